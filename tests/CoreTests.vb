Imports System.Drawing
Imports System.IO
Imports ZaltaLor.Common.Clone
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.String
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Email
Imports ZaltaLor.Common.files
Imports ZaltaLor.Encryption
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.Serialization
Imports ZaltaLor.Common.Math.Geometry

<Collection("Licensed")>
Public Class CoreTests

  ' The helpdesk mail goes through Outlook (the stand-in records it) with the attachment.
  <Fact>
  Public Sub EmailToHelpdeskCarriesAttachment()
    Dim path = IO.Path.GetTempFileName()
    EmailHelper.GenerateEmail("help@example.com", "Report", "Body", path)
    Dim mail = Outlook.Application.SentItems.Last()
    Assert.Equal("help@example.com", mail.To)
    Assert.Equal("Body", mail.Body)
    Assert.Equal({path}, mail.Attachments.ToArray())
  End Sub

  ' Files of 20 MiB or more are not attached but listed under a trouble note; missing paths are skipped.
  <Fact>
  Public Sub EmailListsLargeFilesAndSkipsMissingOnes()
    Dim big = IO.Path.GetTempFileName()
    Using fs As New FileStream(big, FileMode.Open)
      fs.SetLength(20971520)
    End Using
    EmailHelper.GenerateEmail("a@b.c", "S", "Text", New List(Of String) From {big, big & ".none"})
    Dim mail = Outlook.Application.SentItems.Last()
    Assert.Empty(mail.Attachments)
    Assert.StartsWith("Text" & Environment.NewLine & Environment.NewLine & "Troubles with report:", mail.Body)
    Assert.Contains(big, mail.Body)
    File.Delete(big)
  End Sub

  ' A deep clone is another object graph with the same values, also for types not marked serializable.
  <Fact>
  Public Sub DeepCloneCopiesTheWholeGraph()
    Dim source As New List(Of TypeSpecifier) From {New TypeSpecifier("ZaltaLor", "Rock")}
    Dim copy = DeepClone.Clone(source)
    Assert.NotSame(source(0), copy(0))
    Assert.Equal("ZaltaLor", copy(0).Assembly)
    Assert.Equal("Rock", copy(0).Name)
  End Sub

  Private Class Crew
    Private _leader As String
    Public Sub New(leader As String)
      _leader = leader
    End Sub
    Public Function Leader() As String
      Return _leader
    End Function
  End Class

  Private Class DrillCrew
    Inherits Crew
    Public Rigs As New List(Of String)
    Public Shifts As IList(Of String) = New List(Of String) From {"Day"}
    Public Sub New(leader As String)
      MyBase.New(leader)
    End Sub
  End Class

  ' A deep clone of a type not marked serializable keeps its base class's private fields, its
  ' lists and its interface-typed fields.
  <Fact>
  Public Sub DeepCloneKeepsBaseFieldsListsAndInterfaces()
    Dim crew As New DrillCrew("Ann")
    crew.Rigs.Add("Rig 1")
    Dim copy = DeepClone.Clone(crew)
    Assert.Equal("Ann", copy.Leader())
    Assert.Equal({"Rig 1"}, copy.Rigs.ToArray())
    Assert.Equal({"Day"}, copy.Shifts.ToArray())
  End Sub

  ' VOD rule: 0 below the critical diameter, the critical velocity at it, the ideal velocity from
  ' the ideal diameter on, and the fitted curve clamped to those two in between.
  <Fact>
  Public Sub VodFollowsTheDiameterBands()
    Dim vod = Function(d As Double) ExplosiveCalculations.CalculateVOD(d, 50, 3000, 150, 5000, 1.2, 1, 1, 1, 2000, 5000, 1)
    Assert.Equal(0.0, vod(49))
    Assert.Equal(3000.0, vod(50))
    Assert.Equal(5000.0, vod(200))
    Assert.InRange(vod(100), 3000.0, 5000.0)
    Assert.Equal(0.0, ExplosiveCalculations.CalculateIdealVOD(Double.NaN, 5000, 1.2))
    Assert.Equal(2.0, ExplosiveCalculations.RelativeBulkStrengthCalculation(880, 1.7), 6)
  End Sub

  Private Shared Function MakeDetonator(pyrotechnic As Boolean) As Detonator
    Dim delays As New List(Of DetonatorDelay) From {
      New DetonatorDelay With {.DelayNumber = 1, .DelayTime = 25, .Comment = ""},
      New DetonatorDelay With {.DelayNumber = 2, .DelayTime = 50, .Comment = ""}}
    Dim legs As New List(Of DetonatorLegLength)
    For Each l In {6.0, 8.0, 10.0}
      legs.Add(New DetonatorLegLength With {.LegLength = l, .Comment = "", .Color = If(l = 8, Color.Orange, Color.Gray)})
    Next
    Return New Detonator(7, "nonel", "Acme", "UG", "Lab", "", pyrotechnic, delays, 0.1, 0, legs, 2, "Red", Color.Red)
  End Function

  ' Delays by number and time, and the shortest leg longer than the hole length plus slack.
  <Fact>
  Public Sub DetonatorCatalogueGivesDelaysAndLegs()
    Dim d = MakeDetonator(True)
    Assert.Equal(50.0, d.GetDelayFromDelayNumber(2))
    Assert.Equal(1.0, d.GetDelayNumberFromDelayTime(25))
    Assert.Equal(8.0, d.GetLegLength(5))
    Assert.Equal(Color.Orange.ToArgb(), d.GetLegLengthColor(8, Color.Black).ToArgb())
  End Sub

  ' Electronic detonators have no delay numbers; unknown delays, too-long holes and unmatched legs give NaN or the default.
  <Fact>
  Public Sub DetonatorCatalogueRefusesWhatItDoesNotHold()
    Assert.True(Double.IsNaN(MakeDetonator(False).GetDelayFromDelayNumber(2)))
    Dim d = MakeDetonator(True)
    Assert.True(Double.IsNaN(d.GetDelayFromDelayNumber(3)))
    Assert.True(Double.IsNaN(d.GetDelayNumberFromDelayTime(25.5)))
    Assert.True(Double.IsNaN(d.GetLegLength(8)))
    Assert.Equal(Color.Black.ToArgb(), d.GetLegLengthColor(7, Color.Black).ToArgb())
  End Sub

  ' A catalogue primer keeps a clean copy from its last Reset: an edit makes it dirty and Revert
  ' brings the copy's values back.
  <Fact>
  Public Sub PrimerEditsAreRevertedToTheLastReset()
    Dim p As New Primer With {.ID = "Pentolite 400", .PrimerType = "Cast", .ManufacturerName = "Acme", .MiningMethod = "UG",
      .Datasource = "Lab", .Comments = "", .FumeClass = "1", .Diameter = 0.05, .Length = 0.1, .Color = Color.Red}
    p.Reset()
    Assert.False(p.IsDirty())
    p.Diameter = 0.06
    Assert.True(p.IsDirty())
    p.Revert()
    Assert.Equal(0.05, p.Diameter)
    Assert.False(p.IsDirty())
  End Sub

  ' A supplier with a contact written as a versioned stream reads back equal, GUID included.
  <Fact>
  Public Sub SupplierStreamRoundTrip()
    Dim s As New Supplier With {.SupplierID = 3, .Name = "Acme", .Address = "1 Road", .City = "Perth", .Province = "WA", .Country = "AU", .PostalCode = "6000"}
    s.Contacts.Add(New SupplierContact With {.Name = "Ann", .Title = "Eng", .Phone = "1", .Mobile = "2", .Fax = "3", .Email = "a@b.c"})
    Dim ms As New IO.MemoryStream()
    s.Write(ms, iRing.Aegis.Base.Version.Latest)
    ms.Position = 0
    Dim back As New Supplier(ms)
    Assert.True(back.Equals(s))
    Assert.Equal(s.GUID, back.GUID)
    Assert.Equal("a@b.c", back.Contacts.Single().Email)
    back.City = "Kalgoorlie"
    Assert.False(back.Equals(s))
  End Sub

  ' A stream from a newer version, or one without a version, is refused before any field is read.
  <Fact>
  Public Sub StreamsOfUnknownVersionAreRefused()
    For Each v In {0, 99}
      Dim ms As New IO.MemoryStream(BitConverter.GetBytes(v))
      Assert.Throws(Of NotSupportedVersionException)(Function() New Detonator(ms))
    Next
  End Sub

  ' A detonator clone keeps its delays and legs, and the name comes back upper-cased.
  <Fact>
  Public Sub DetonatorCloneKeepsItsCatalogue()
    Dim copy = MakeDetonator(True).Clone()
    Assert.Equal("NONEL", copy.ID)
    Assert.Equal(50.0, copy.GetDelayFromDelayNumber(2))
    Assert.Equal(8.0, copy.GetLegLength(5))
  End Sub

  ' Delays and legs without a comment hash like equal ones, and their detonator still clones;
  ' a cloned leg hashes like the leg it copies.
  <Fact>
  Public Sub DetonatorEntriesWithoutCommentHashAndClone()
    Dim d = MakeDetonator(True)
    d.PyrotechnicDelays(0).Comment = Nothing
    d.LegLengths(0).Comment = Nothing
    Assert.Contains(New DetonatorDelay With {.DelayNumber = 1, .DelayTime = 25}, New HashSet(Of DetonatorDelay)(d.PyrotechnicDelays))
    Assert.Contains(New DetonatorLegLength With {.LegLength = 6, .Color = Color.Gray}, New HashSet(Of DetonatorLegLength)(d.LegLengths))
    Dim copy = d.Clone()
    Assert.Equal(25.0, copy.GetDelayFromDelayNumber(1))
    Assert.Contains(d.LegLengths(1), New HashSet(Of DetonatorLegLength)(copy.LegLengths))
  End Sub

  ' Gzip text round trip, the standard CRC-32 check value, AES-256 round trip and a free file name.
  <Fact>
  Public Sub CompressHashEncryptAndName()
    Dim text = "ring R1; hole H1, 12.5 m"
    Assert.Equal(text, Zip.Decompress(Zip.Compress(text), System.Text.Encoding.UTF8))
    Assert.Equal(Of Integer)(&HCBF43926, New CRC32().Calculate("123456789"))
    Dim helper As New SymetricEncryptionHelper With {.Salt = New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, .Iterations = 1000}
    Dim secret = helper.Transform(New Byte() {1, 2, 3}, helper.InitSymmetric(Security.Cryptography.Aes.Create(), "key", 256).CreateEncryptor())
    Assert.NotEqual(New Byte() {1, 2, 3}, secret)
    Assert.Equal(New Byte() {1, 2, 3}, helper.Transform(secret, helper.InitSymmetric(Security.Cryptography.Aes.Create(), "key", 256).CreateDecryptor()))
    Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    IO.File.WriteAllText(IO.Path.Combine(dir, "report.txt"), "")
    Assert.Equal("report0.txt", Paths.GenerateNewFileName(dir, "report", ".txt"))
  End Sub

  ' Empty input compresses to Nothing, a missing key is refused, and a CRC sees any changed byte.
  <Fact>
  Public Sub CompressAndEncryptEdgeCases()
    Assert.Null(Zip.Compress(""))
    Assert.Throws(Of ArgumentNullException)(Function() EncryptionHelper.EncryptAES256(New Byte() {1}, ""))
    Dim helper As New SymetricEncryptionHelper With {.Salt = New Byte(7) {}, .Iterations = 10}
    Assert.Throws(Of InvalidOperationException)(Function() helper.InitSymmetric(Security.Cryptography.Aes.Create(), "key", 100))
    Dim crc As New CRC32()
    Assert.NotEqual(crc.Calculate(New Byte() {1, 2, 3}), crc.Calculate(New Byte() {1, 2, 4}))
  End Sub

  ' AES-256 runs on the helper's own salt and iterations; a wrong key does not decrypt.
  <Fact>
  Public Sub Aes256RoundTripsOnDefaultSalt()
    Dim secret = EncryptionHelper.EncryptAES256(New Byte() {1, 2, 3}, "key")
    Assert.Equal(New Byte() {1, 2, 3}, EncryptionHelper.DecryptAES256(secret, "key"))
    Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() EncryptionHelper.DecryptAES256(secret, "other"))
  End Sub

  ' The text overloads carry the cipher as Base64, so a text comes back whole.
  <Fact>
  Public Sub Aes256TextRoundTrips()
    Assert.Equal("Ring R1: 12 holes", EncryptionHelper.DecryptAES256(EncryptionHelper.EncryptAES256("Ring R1: 12 holes", "key-1"), "key-1"))
  End Sub

  ' A file name made from a full path keeps it and gives its extension.
  <Fact>
  Public Sub DataFileNameTakesAFullPath()
    Dim name As New DataFileName("C:\blasts\stope 4.csv")
    Assert.Equal("C:\blasts\stope 4.csv", name.FullPath)
    Assert.Equal("csv", name.FileExtension)
    Dim bare As New DataFileName("C:\blasts\stope 4")
    Assert.Equal({"", "stope 4"}, {bare.FileExtension, bare.ExtensionlessFileName})
  End Sub

  Private Shared Function DataSet(value As Double) As AnnotatedDataSet
    Return New AnnotatedDataSet(New List(Of Double) From {value})
  End Function

  Private Shared Function MakeRock(density As Double) As Rock
    Return New Rock With {.DensityDataSet = DataSet(density), .PWaveVelocityDataSet = DataSet(5196), .SWaveVelocityDataSet = DataSet(3000)}
  End Function

  ' Shear and Young's moduli and Poisson's ratio derived from density and wave velocities.
  <Fact>
  Public Sub RockDerivesModuliFromWaveVelocities()
    Dim r = MakeRock(2.7)
    Rock.UpdateCalculations(r)
    Assert.Equal(0.25, r.PoissonsRatio, 3)
    Assert.Equal(24.3, r.ShearModulus, 6)
    Assert.Equal(2 * r.ShearModulus * (1 + r.PoissonsRatio), r.YoungsModulus, 6)
  End Sub

  ' Validation refuses a density of 0.0005 g/cc, lets empty values through only when asked, and
  ' flags a negative tensile strength as an error.
  <Fact>
  Public Sub RockValidationRefusesImpossibleValues()
    Dim v As New RockValidationObject With {.DensityRequired = True}
    Assert.True(v.isValid(MakeRock(2.7), False))
    Assert.False(v.isValid(MakeRock(0.0005), False))
    Assert.True(v.isValid(New Rock(), True))
    Assert.False(v.isValid(New Rock(), False))
    Assert.Equal(Message.MessageType.Err, RockValidationObject.StaticTensileStrength(-1).TypeOfMessage)
  End Sub

  Private Shared Function MakeExplosive(name As String) As Explosive
    Dim vod As New VODParameters With {.Name = "ANFO", .Vi_Slope = 3871, .Vi_Intercept = 4877, .m_Term = 3, .n_Term = 3.86,
      .VelocityParameter = 2133.6, .CriticalDiameter = 38.1, .IdealDiameter = 304.8, .Density = 0.8}
    vod.AutoCalculateVelocities()
    Return New Explosive("Acme", 1, name, "UG", "Lab", "", "1", True, -10, 40, Double.NaN, 0.8, 1, 0.94, 880, False, 0, 0, 0, True, "", Color.Blue, vod)
  End Function

  ' The VOD curve of a product and the bulk energy at the ideal velocity.
  <Fact>
  Public Sub ExplosiveVodCurveAndEnergy()
    Dim e = MakeExplosive("ANFO")
    Assert.Equal(2133.6, e.CriticalVelocity, 6)
    Assert.Equal(4877 + 3871 * (0.8 - 1), e.IdealVelocity, 6)
    Assert.Equal(0.0, e.GetVOD(30))
    Assert.Equal(e.IdealVelocity, e.GetVOD(400), 6)
    Assert.InRange(e.GetVOD(100), e.CriticalVelocity, e.IdealVelocity)
    Assert.Equal(0.8 * 880 * 4.184, e.CalculateBulkInternalEnergy(e.IdealVelocity), 6)
  End Sub

  ' Products saved one gzip file each load back with their curve; a missing folder loads empty.
  <Fact>
  Public Sub ExplosiveCollectionSavesAndLoads()
    Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Dim products As New ExplosiveCollection(New List(Of Explosive) From {MakeExplosive("Anfo"), MakeExplosive("Emulsion")})
    products.Save(dir, ".exp")
    Dim back = ExplosiveCollection.Load(dir, ".exp")
    Assert.Equal({"Anfo", "Emulsion"}, back.Select(Function(x) x.Name).OrderBy(Function(n) n).ToArray())
    Assert.Equal("ACME", back.First().ManufacturerName)
    Assert.Equal(products(0).GetVOD(100), back.First().GetVOD(100), 6)
    Assert.Empty(ExplosiveCollection.Load(IO.Path.Combine(dir, "none"), ".exp"))
  End Sub

  ' Products load while another reader holds one of their files open.
  <Fact>
  Public Sub ExplosiveCollectionLoadsFilesOpenForReading()
    Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Call New ExplosiveCollection(New List(Of Explosive) From {MakeExplosive("Anfo")}).Save(dir, ".exp")
    Using IO.File.OpenRead(IO.Directory.GetFiles(dir).Single())
      Assert.Single(ExplosiveCollection.Load(dir, ".exp"))
    End Using
  End Sub

  Private Shared Function MakeHole(id As String, length As Double) As Hole
    Return HoleFactory.NewStraightHole(id, New Point3(0, 0, 0), New Point3(0, 0, -length), 0.05, False)
  End Function

  Private Shared Function AddCharge(h As Hole, fromCollar As Double, toCollar As Double) As Charge
    Dim c As New Charge(h.Polyline.CloneSection(fromCollar, toCollar), MakeExplosive("ANFO"), 0.05)
    h.addCharge(c)
    Return c
  End Function

  ' Charge mass from its volume and loaded density, and the ring totals over its holes.
  <Fact>
  Public Sub ChargeMassAndRingTotals()
    Dim ring As New Ring("R1")
    Dim h1 = MakeHole("H1", 10)
    Dim h2 = MakeHole("H2", 12)
    ring.Holes.Add(h1)
    ring.Holes.Add(h2)
    Dim c = AddCharge(h1, 2, 6)
    AddCharge(h2, 1, 11)
    Assert.Equal(4.0, c.length, 6)
    Assert.Equal(2.0, c.From, 6)
    Assert.Equal(System.Math.PI * 0.05 ^ 2 * 4 * 0.8 * 1000, c.mass, 6)
    Assert.Equal(System.Math.PI * 0.05 ^ 2 * 14 * 0.8 * 1000, ring.CalculateMassOfExplosives(), 6)
    Assert.Equal(22.0, ring.CalculateTotalLengthDrilled(), 6)
    Assert.Equal(2, ring.GetChargeCount())
  End Sub

  ' Each explosive and diameter entry of the ring info ends its own line.
  <Fact>
  Public Sub RingInfoEndsEachEntryWithANewLine()
    Dim ring As New Ring("R1")
    ring.Holes.Add(MakeHole("H1", 10))
    AddCharge(ring.Holes(0), 2, 6)
    Assert.EndsWith("kg" & vbTab & Environment.NewLine, ring.GetRingInfo())
  End Sub

  ' Hole names sort naturally, ascending and descending.
  <Fact>
  Public Sub HolesSortByNaturalName()
    Dim holes = {"H10", "H2", "H2A", "H1"}.Select(Function(n) MakeHole(n, 10)).ToList()
    holes.Sort(New ZaltaLor.Common.Sorting.HoleNameNaturalSortComparer(True, ZaltaLor.Common.Sorting.TableSortOptions.HoleSortOrderOptions.Hole))
    Assert.Equal({"H1", "H2", "H2A", "H10"}, holes.Select(Function(h) h.Id))
    holes.Sort(New ZaltaLor.Common.Sorting.HoleNameNaturalSortComparer(False, ZaltaLor.Common.Sorting.TableSortOptions.HoleSortOrderOptions.Hole))
    Assert.Equal({"H10", "H2A", "H2", "H1"}, holes.Select(Function(h) h.Id))
  End Sub

  ' A ring backup brings back the ring's name, its holes and the state of their charges.
  <Fact>
  Public Sub RingBackupRestoresHolesAndCharges()
    Dim ring As New Ring("R1")
    Dim h1 = MakeHole("H1", 10)
    Dim h2 = MakeHole("H2", 12)
    ring.Holes.Add(h1)
    ring.Holes.Add(h2)
    h1.Ring = ring
    Dim c = AddCharge(h1, 2, 6)
    Dim backup As New RingBackup(ring)
    ring.ID = "R1 edited"
    ring.Holes.Remove(h2)
    c.Radius = 0.1
    backup.Restore()
    Assert.Equal("R1", ring.ID)
    Assert.Equal({h1, h2}, ring.Holes.ToArray())
    Assert.Same(ring, h1.Ring)
    Assert.Equal(0.05, c.Radius, 6)
    Assert.Same(c, h1.Charges.Single())
  End Sub

  ' The cached charge figures are recomputed after a change of radius or explosive.
  <Fact>
  Public Sub ChargeFiguresFollowRadiusAndExplosive()
    Dim c = AddCharge(MakeHole("H1", 10), 2, 6)
    Dim before = c.mass
    c.Radius = 0.1
    Assert.Equal(4 * before, c.mass, 6)
    Assert.Equal(System.Math.PI * 0.1 ^ 2 * 0.8 * 1000, c.linearChargeConcentration, 6)
    c.Explosive = Nothing
    Assert.True(Double.IsNaN(c.mass))
  End Sub

  ' While a deferred calculation runs, a density change drops the cached concentration too.
  <Fact>
  Public Sub DeferredChargeFiguresFollowTheDensity()
    Dim c = AddCharge(MakeHole("H1", 10), 2, 6)
    Dim figures As New ChargeViewModel(c)
    Dim before = figures.LinearChargeConcentration
    Pref.DeferredCalculationInProgress = True
    Try
      c.Explosive.LoadedDensity = 1.6
      c.OnPropertyChanged(Explosive.PI_LOADEDDENSITY)
      Assert.Equal(2 * before, figures.LinearChargeConcentration, 6)
    Finally
      Pref.DeferredCalculationInProgress = False
    End Try
  End Sub

  ' A charge end may move wherever the charge keeps its minimum length, here 1 m.
  <Fact>
  Public Sub ChargeEndsMoveWhileTheMinimumLengthFits()
    Dim h = MakeHole("H1", 10)
    Dim top = AddCharge(h, 0.5, 1.5)
    Dim bottom = AddCharge(h, 8.5, 10)
    Dim valid As Double
    Assert.True(top.TryGetValidCollar(0.25, valid, 1))
    Assert.True(bottom.TryGetValidToe(9.75, valid, 1))
  End Sub

  ' A charge diameter without a velocity data set is clean after Reset, and its copy has none.
  <Fact>
  Public Sub ChargeDiameterWithoutVelocitiesStaysClean()
    Dim d As New ExplosiveChargeDiameter With {.ChargeDiameter = 0.05, .PackageType = "", .DataSource = ""}
    d.Reset()
    Assert.False(d.IsDirty())
    Assert.Null(d.Clone().DetonationVelocityDataSet)
  End Sub

  ' Surveying a hole to a shorter length locks it; removing the survey unlocks it again.
  <Fact>
  Public Sub SurveyLocksAndUnlocksAHole()
    Dim h = MakeHole("H1", 10)
    Assert.False(h.IsLocked)
    h.ManuallyLocked = True
    Assert.True(h.IsLocked)
    h.ManuallyLocked = False
    h.ConvertToSurveyedHoleWithNewLength(8, Hole.SurveyChargeRule.NoCopy)
    Assert.True(h.IsSurveyed)
    Assert.True(h.IsLocked)
    Assert.False(h.CanBeUnlocked)
    Assert.Equal(8.0, h.length, 6)
    h.RemoveSurveyedHole()
    Assert.False(h.IsLocked)
    Assert.Equal(10.0, h.length, 6)
  End Sub

  ' Survey charge rules on a hole shortened from 20 to 18. ToeAndLength shifts every charge by the
  ' drift, clipping at the collar and dropping those before it; CollarAndLength keeps the collar
  ' offsets, cutting at the new toe and dropping those past it.
  <Fact>
  Public Sub SurveyChargeRulesRefitCharges()
    Dim spans = Function(h As Hole) h.Charges.Select(Function(c) System.Math.Round(c.From, 6) & "-" & System.Math.Round(c.To, 6)).OrderBy(Function(s) s).ToArray()
    Dim a = MakeHole("A", 20)
    AddCharge(a, 5, 10)
    AddCharge(a, 1, 4)
    AddCharge(a, 0, 1)
    a.ConvertToSurveyedHoleWithNewLength(18, Hole.SurveyChargeRule.ToeAndLength)
    Assert.Equal({"0-2", "3-8"}, spans(a))
    Dim b = MakeHole("B", 20)
    AddCharge(b, 5, 10)
    AddCharge(b, 12, 19)
    AddCharge(b, 19.5, 20)
    b.ConvertToSurveyedHoleWithNewLength(18, Hole.SurveyChargeRule.CollarAndLength)
    Assert.Equal({"12-18", "5-10"}, spans(b))
  End Sub

  ' CollarAndLength on a hole shortened from 20 to 18 drops a charge that starts at the new toe.
  <Fact>
  Public Sub SurveyDropsAChargeStartingAtTheNewToe()
    Dim h = MakeHole("A", 20)
    AddCharge(h, 5, 10)
    AddCharge(h, 18, 19.5)
    h.ConvertToSurveyedHoleWithNewLength(18, Hole.SurveyChargeRule.CollarAndLength)
    Assert.Equal(5.0, h.Charges.Single().From, 6)
  End Sub

  ' Hole lines with the same values are equal either way round; an empty comment matches none.
  <Fact>
  Public Sub HoleLinesWithEqualValuesAreEqual()
    Dim a As New HoleLine("H1", New Point3(0, 0, 0), New Point3(0, 0, -10), 0.05, False, "")
    Dim b As New HoleLine("H1", New Point3(0, 0, 0), New Point3(0, 0, -10), 0.05, False, Nothing)
    Assert.True(Object.Equals(a, b))
    Assert.True(Object.Equals(b, a))
  End Sub

  ' A hole in the version 3 layout reads back with its pivot point.
  <Fact>
  Public Sub Version3HoleKeepsItsPivotPoint()
    Dim h = MakeHole("H1", 10)
    h.PivotPoint = New Point3(1, 2, 3)
    Dim ms As New MemoryStream()
    HoleSerialization.Write_v3(h, ms, iRing.Aegis.Base.Version.Latest)
    ms.Position = 0
    Assert.Equal(h.PivotPoint, HoleSerialization.Read(ms).PivotPoint)
  End Sub

  ' Removing the only class keeps it; a class removed along with one of another legend still
  ' goes and the rest are renumbered; a legend without a name clones.
  <Fact>
  Public Sub LegendRemovesClassesAndClones()
    Dim legend As New Legend()
    legend.Entries.Add(New Legend.LegendEntry(legend, -1, "", Color.Red, Color.Red, 1, Drawing2D.DashStyle.Solid))
    legend.remove(legend.Entries.ToList())
    Assert.Single(legend.Entries)
    legend.add()
    legend.add()
    legend.remove(New List(Of Legend.LegendEntry) From {legend.Entries(0), New Legend.LegendEntry(New Legend(), -1, "", Color.Red, Color.Red, 1, Drawing2D.DashStyle.Solid)})
    Assert.Equal(2.0, legend.Entries(1).LowerBound)
    Assert.Equal(2, legend.Clone().Entries.Count)
  End Sub

  ' A ring written as a versioned stream reads back with its holes and charges; the CRC
  ' comparison finds an unchanged copy equal and a changed one different.
  <Fact>
  Public Sub RingStreamRoundTrip()
    Dim ring As New Ring("R7")
    ring.Holes.Add(MakeHole("H1", 10))
    Dim h2 = MakeHole("H2", 12)
    ring.Holes.Add(h2)
    Assert.True(Ring.Equals(ring, RingFactory.BinaryStreamClone(ring)))
    AddCharge(h2, 2, 6)
    Dim copy = RingFactory.BinaryStreamClone(ring)
    Assert.Equal("R7", copy.ID)
    Assert.Equal({"H1", "H2"}, copy.Holes.Select(Function(x) x.Id).ToArray())
    Assert.Equal(12.0, copy.Holes(1).length, 6)
    Assert.Equal(ring.CalculateMassOfExplosives(), copy.CalculateMassOfExplosives(), 6)
    copy.Holes(0).ManuallyLocked = True
    Assert.False(Ring.Equals(ring, copy))
  End Sub

  ' A charge goes to JSON through the type binder and back with its explosive and radius;
  ' an explosive's JSON clone equals it.
  <Fact>
  Public Sub ChargeJsonRoundTrip()
    Dim h = MakeHole("H1", 10)
    Dim c = AddCharge(h, 2, 6)
    Dim text = ChargeSerialization.Serialize(c)
    Dim back = ChargeSerialization.Deserialize(text)
    Assert.Equal(0.05, back.Radius)
    Assert.Equal("ANFO", back.Explosive.Name)
    Assert.Equal(c.mass, back.mass, 6)
    Assert.True(c.Explosive.JSONClone().Equals(c.Explosive))
  End Sub

  ' The binder writes only registered type names and refuses to load any other.
  <Fact>
  Public Sub BinderRefusesUnregisteredTypes()
    Dim binder As New SerializationBinder()
    Dim assemblyName As String = Nothing, typeName As String = Nothing
    Assert.ThrowsAny(Of Exception)(Sub() binder.BindToName(GetType(Uri), assemblyName, typeName))
    Assert.ThrowsAny(Of Exception)(Function() binder.BindToType("Other", "Rock"))
    Assert.Equal(GetType(RockDP), binder.BindToType("zaltalor", "rock"))
  End Sub

  ' A rock's attenuation goes through its data package, and a priming rule list
  ' package takes its rules.
  <Fact>
  Public Sub PackagesKeepAttenuationAndRules()
    Dim rock = MakeRock(2.7)
    rock.AttenuationSlope = 1.6
    rock.AttenuationYIntercept = 700
    rock.AttenuationIsPointBlastType = True
    Dim back = RockDP.LoadFromDataPackage(RockDP.GetDataPackage(rock))
    Assert.Equal(Tuple.Create(1.6, 700.0, True), Tuple.Create(back.AttenuationSlope, back.AttenuationYIntercept, back.AttenuationIsPointBlastType))
    Assert.Single(PrimingRuleListDP.GetDataPackage(New PrimingRuleList(New List(Of PrimingRule) From {New PrimingRule()})).Rules)
  End Sub

  ' A polygon-style package saved under its own type name loads again.
  <Fact>
  Public Sub PolygonStylePackageLoadsUnderItsOwnName()
    Dim dp = JSONHelper.Deserialize(Of Object)("{""$type"":""PolygonStyleDP, ZaltaLor""}", SerializationBinder.SerializationSettings())
    Assert.IsType(Of PolygonStyleDP)(dp)
  End Sub

  ' The colour wheel hands out distinct colours, and colour data is read as hex.
  <Fact>
  Public Sub ColourWheelTurnsAndColourDataIsHex()
    Dim wheel As New Common.Colors.ColorWheel()
    Assert.NotEqual(wheel.GetNextNonStaticColor(), wheel.GetNextNonStaticColor())
    Assert.Equal(Color.FromArgb(255, 128, 255, 0), Common.Colors.ColorHelper.ColourFromData("#FF80FF00").Value)
  End Sub

  ' The opposite of a colour inverts red, green and blue and keeps its alpha.
  <Fact>
  Public Sub OppositeColourInvertsItsChannels()
    Assert.Equal(Color.FromArgb(128, 245, 235, 225), Common.Colors.ColorHelper.FindOppositeColor(Color.FromArgb(128, 10, 20, 30)))
  End Sub

  ' Six digits are an opaque colour; eight still lead with alpha. Hex letters may be either case.
  <Fact>
  Public Sub SixDigitColourDataIsOpaque()
    Assert.Equal(&HFF112233, Common.Colors.ColorHelper.ColourFromData("#112233").Value.ToArgb())
    Assert.Equal(&H80FF0000, Common.Colors.ColorHelper.ColourFromData("#80FF0000").Value.ToArgb())
    Assert.Equal(&HFFAABBCC, Common.Colors.ColorHelper.ColourFromData("#aabbcc").Value.ToArgb())
  End Sub

  ' A mine or contact with texts left out hashes like an equal one that differs only in case.
  <Fact>
  Public Sub MinesAndContactsWithMissingTextsHashAlike()
    Assert.Contains(New MineContact With {.Name = "ANN"}, New HashSet(Of MineContact) From {New MineContact With {.Name = "Ann"}})
    Assert.Contains(New Mine With {.Name = "STOPE 4"}, New HashSet(Of Mine) From {New Mine With {.Name = "Stope 4"}})
  End Sub

  ' An edit of the pivot plane distance makes a rig dirty; a copy under another ID hashes alike.
  <Fact>
  Public Sub DrillRigSeesPivotEditsAndHashesLikeItsCopy()
    Dim rig As New DrillRig With {.Name = "Rig 1", .Manufacturer = "Acme", .Comments = ""}
    rig.Reset()
    rig.PivotPlaneDistance = 0.3
    Assert.True(rig.IsDirty())
    Dim copy = rig.Clone()
    copy.DrillRigID = 9
    Assert.Contains(copy, New HashSet(Of DrillRig) From {rig})
  End Sub

  Private Shared Function MakeSupplier(name As String) As Supplier
    Return New Supplier With {.Name = name, .Address = "1 Road", .City = "Perth", .Province = "WA", .Country = "AU", .PostalCode = "6000"}
  End Function

  ' A repository saved empty loads as empty over items it held.
  <Fact>
  Public Sub RepositoryLoadedFromAnEmptySaveHoldsNothing()
    Dim saved As New MemoryStream()
    Call New Data.Core.Files.CoreFileRepository(Of Supplier)().Save(saved)
    saved.Position = 0
    Dim repository As New Data.Core.Files.CoreFileRepository(Of Supplier)()
    repository.Add(MakeSupplier("Acme"))
    repository.Load(saved)
    Assert.Empty(repository.Items())
  End Sub

  ' The local library is created on first load, saved with a supplier, a product and a
  ' drill rig, and loads again with them.
  <Fact>
  Public Sub LibrarySavesAndLoadsAgain()
    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "library.dat")
    Dim library As New Data.Core.Files.CompressedFlatFileRepositoryService()
    library.Load(path)
    Assert.True(IO.File.Exists(path))
    library.Suppliers.Add(MakeSupplier("Acme"))
    library.Explosives.Add(MakeExplosive("ANFO"))
    library.DrillRigs.Add(New DrillRig() With {.Name = "Rig 1", .Manufacturer = "Acme", .Comments = ""})
    Assert.True(library.IsDirty())
    library.Save(path)
    Assert.False(library.IsDirty())
    Dim again As New Data.Core.Files.CompressedFlatFileRepositoryService()
    again.Load(path)
    Assert.Equal("Acme", again.Suppliers.Items().Single().Name)
    Assert.Equal(library.Explosives.Items().Single().GetVOD(100), again.Explosives.Items().Single().GetVOD(100), 6)
    Assert.Equal("Rig 1", again.DrillRigs.Items().Single().Name)
    Assert.Empty(again.Rocks.Items())
  End Sub

  ' A library named by a bare file name is made in the working folder.
  <Fact>
  Public Sub LibrarySavesUnderBareFileName()
    Dim name = Guid.NewGuid().ToString() & ".dat"
    Call New Data.Core.Files.CompressedFlatFileRepositoryService().Load(name)
    Assert.True(IO.File.Exists(name))
    IO.File.Delete(name)
  End Sub

  ' An older library file, without drill rigs, does not keep those of the library
  ' loaded before it.
  <Fact>
  Public Sub OlderLibraryDropsEarlierDrillRigs()
    Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Dim older = IO.Path.Combine(dir, "older.dat")
    Using gz As New IO.Compression.GZipStream(New FileStream(older, FileMode.Create), IO.Compression.CompressionMode.Compress)
      Call New BinaryWriter(gz).Write(1)
      Call New Data.Core.Files.CoreFileRepository(Of Mine)().Save(gz)
      Call New Data.Core.Files.CoreFileRepository(Of Supplier)().Save(gz)
      Call New Data.Core.Files.CoreFileRepository(Of Explosive)().Save(gz)
      Call New Data.Core.Files.CoreFileRepository(Of Rock)().Save(gz)
    End Using
    Dim library As New Data.Core.Files.CompressedFlatFileRepositoryService()
    library.Load(IO.Path.Combine(dir, "library.dat"))
    library.DrillRigs.Add(New DrillRig() With {.Name = "Rig 1", .Manufacturer = "Acme", .Comments = ""})
    library.Load(older)
    Assert.Empty(library.DrillRigs.Items())
  End Sub

  ' An edited item makes the library dirty until it is reverted; a second item of the same name
  ' gets a unique one.
  <Fact>
  Public Sub LibraryRevertsEditsAndKeepsNamesUnique()
    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "library.dat")
    Dim library As New Data.Core.Files.CompressedFlatFileRepositoryService()
    library.Load(path)
    library.Suppliers.Add(MakeSupplier("Acme"))
    library.Save(path)
    Dim s = library.Suppliers.Items().Single()
    s.City = "Kalgoorlie"
    Assert.True(library.IsDirty())
    library.RevertDirtyItems()
    Assert.Equal("Perth", s.City)
    Assert.False(library.IsDirty())
    library.Suppliers.AddItemWithUniqueName(MakeSupplier("Acme"))
    Assert.Equal(2, library.Suppliers.Items().Select(Function(x) x.Name).Distinct().Count())
  End Sub

  ' Equal mine locations hash alike, unset texts included, and a Division edit counts as unsaved.
  <Fact>
  Public Sub MineLocationHashFollowsEqualsAndDivisionIsTracked()
    Dim a As New MineLocation With {.Name = "Drift 4", .MineLocationID = 1}
    Dim b As New MineLocation With {.Name = "DRIFT 4", .MineLocationID = 2}
    Assert.True(a.Equals(b))
    Assert.Equal(a.GetHashCode(), b.GetHashCode())
    Dim m As New MineLocation With {.Name = "Drift 4", .MineLevel = "L1", .OreBody = "Main", .Workplace = "W", .Stope = "S", .Comment = "", .Division = "North"}
    m.Reset()
    m.Division = "South"
    Assert.True(m.IsDirty())
  End Sub

  ' Data values equal apart from letter case and time hash alike.
  <Fact>
  Public Sub EqualDataValuesHashAlike()
    Dim a As New AnnotatedDataValue(2.5, "Lab", New Date(2024, 1, 1))
    Dim b As New AnnotatedDataValue(2.5, "LAB", New Date(2025, 1, 1))
    Assert.Equal(a, b)
    Assert.Equal(a.GetHashCode(), b.GetHashCode())
  End Sub

  ' A new primer with its texts unset clones; equal primers hash alike; Nothing sorts first.
  <Fact>
  Public Sub NewPrimerClonesHashesAndSortsAfterNothing()
    Assert.Equal("CAST", New Primer With {.ID = "Cast"}.Clone().ID)
    Dim a As New Primer With {.ID = "Cast", .Diameter = 0.05}
    Dim b As New Primer With {.ID = "CAST", .Diameter = 0.050000001, .PrimerID = 9}
    Assert.True(a.Equals(b))
    Assert.Equal(a.GetHashCode(), b.GetHashCode())
    Assert.True(a.CompareTo(Nothing) > 0)
  End Sub

  ' A rule without a unit takes a distance and compares; a rule list without rules compares too.
  <Fact>
  Public Sub PrimingRulesWithoutUnitOrRulesCompare()
    Dim r As New PrimingRule With {.Distance = 0.5}
    Assert.Equal(0.5, r.Distance)
    Assert.True(r.Equals(New PrimingRule With {.Distance = 0.5}))
    Assert.False(New PrimingRuleList(Nothing).Equals(New PrimingRuleList(New List(Of PrimingRule) From {r})))
  End Sub

  ' A version 6 ring stream (no primer tables, margin pairs after the flag) reads completely.
  <Fact>
  Public Sub Version6RingStreamReads()
    Dim ms As New MemoryStream
    Dim bw As New BinaryWriter(ms)
    bw.Write(6) : bw.Write("R6") : bw.Write(CByte(0)) : bw.Write(CUShort(0))
    bw.Write(CUShort(1)) : bw.Write(1.0) : bw.Write(2.0) : bw.Write(3.0)
    bw.Write(0.0) : bw.Write(0.0) : bw.Write(1.0) : bw.Write(5.0)
    bw.Write(True) : bw.Write(1) : bw.Write(0) : bw.Write(7)
    ms.Position = 0
    Dim ring = RingSerialization.Read(ms)
    Assert.Equal("R6", ring.ID)
    Assert.Empty(ring.Holes)
    Assert.Equal(3.0, ring.PivotPoints.Single().Z)
    Assert.True(ring.AutomaticallySequenced)
    Assert.Equal(ms.Length, ms.Position)
  End Sub

  ' A rock without data sets is clean right after Reset; unset texts clone; Revert drops a mine
  ' location added since; a replaced data set no longer reaches the rock.
  <Fact>
  Public Sub RockResetRevertAndReplacedDataSets()
    Dim r As New Rock With {.Name = "Granite", .RockType = "", .DataSource = "", .Comments = "", .MineLocation = "", .OreBody = "", .Level = "", .RockAlias = ""}
    r.Reset()
    Assert.False(r.IsDirty())
    Assert.Equal("", New Rock().Clone().Name)
    r.MineLocationID = New MineLocation()
    r.Revert()
    Assert.Null(r.MineLocationID)
    Dim old = DataSet(2.7)
    r.DensityDataSet = old
    r.DensityDataSet = DataSet(2.8)
    Dim raised = 0
    AddHandler r.PropertyChanged, Sub(sender, e) raised += 1
    old.Name = "Old"
    Assert.Equal(0, raised)
  End Sub

  ' A zero tensile strength is reported against the tensile strength, not the density.
  <Fact>
  Public Sub ZeroTensileStrengthNamesTheTensileStrength()
    Assert.Equal(RockValidationObject.STS_Valid(-1).MessageString, RockValidationObject.STS_Valid(0).MessageString)
  End Sub

  ' A pattern with holes is unequal to one without; a hole with no radii is drilled once, and two
  ' missing holes sort as equal.
  <Fact>
  Public Sub SlotPatternsWithoutHolesAndHolesWithoutRadii()
    Assert.False(New SlotPattern().Equals(New SlotPattern(Nothing, Nothing, Nothing, Nothing)))
    Assert.Equal(10.0, New SlotPatternHole(0, 0, New Double() {}, False).GetDrilledLength(MakeHole("H1", 10)), 9)
    Assert.Equal(0, New SlotPatternHole.SortSlotPatternHoles().Compare(Nothing, Nothing))
  End Sub

  ' A supplier and its copy hash alike, and so do contacts that differ only in case or unset texts.
  <Fact>
  Public Sub SuppliersAndContactsHashLikeTheyCompare()
    Dim s = MakeSupplier("Acme")
    s.Contacts.Add(New SupplierContact With {.Name = "Ann", .Title = "Eng", .Phone = "1", .Mobile = "2", .Fax = "3", .Email = "a@b.c"})
    Dim copy = s.Clone()
    Assert.True(s.Equals(copy))
    Assert.Equal(s.GetHashCode(), copy.GetHashCode())
    Assert.Equal(New SupplierContact With {.Name = "Ann"}.GetHashCode(), New SupplierContact With {.Name = "ANN"}.GetHashCode())
  End Sub

  ' A VOD data point without a comment can be cloned.
  <Fact>
  Public Sub VodDataPointWithoutCommentClones()
    Assert.NotNull(New VODDataPoint_DEPRECATED With {.Diameter = 50}.Clone())
  End Sub

End Class
