Imports System.Threading
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.RingGeneration

<Collection("Licensed")>
Public Class RingTests

  ' A drift 5 wide and 4.5 high running north along y.
  Private Shared Function Drift() As Mesh
    Return Box(-2.5, 2.5, -10, 10, 0, 4.5)
  End Function

  Private Shared Function NewRig() As DrillRig
    Return New DrillRig With {.Width = 2, .Height = 3, .PivotPointHeight = 1.5, .LeftWallOffset = 0.5, .RightWallOffset = 0.5,
                              .MastLength = 3, .MastWidth = 0.4, .MastRockDrillLength = 1, .MaximumHoleLength = 25}
  End Function

  Private Shared Function Fan(spacing As Double) As DrillingParameters
    Return New DrillingParameters With {.Spacing = spacing, .HoleRadius = 0.05, .MinAngle = -System.Math.PI / 3, .MaxAngle = System.Math.PI / 3,
                                        .MinCollarSpacing = 0, .MinHoleLength = 1, .MaxHoleLength = 15, .DicingParameter = -1, .IgnoreContacts = True}
  End Function

  ' The fan across the drift at y = 0 from the rig set up 1.5 above the floor.
  Private Shared Function GenerateRing(rig As DrillRig, parameters As DrillingParameters, contacts As Mesh()) As Ring
    Dim plane As New Plane3(New Point3(0, 0, 0), Vector3.North)
    Dim region As PivotingRegion2 = New DrillPlacementModule(rig, {Drift()}).SetupDrill(plane, 0, 0, New Point3(0, 0, 2), 0, False)
    Dim generator As RingGenerator = RingGenerator.Create({Drift()}, New Mesh() {}, contacts, rig)
    Assert.IsType(If(rig.UseFixedPivots, GetType(RingGeneratorFixedPivots2), GetType(RingGeneratorConstantElevation)), generator)
    Return generator.GenearateRing(parameters, plane, New Point3(0, 0, 1.5), Vector3.Up, region, False, 20, CancellationToken.None, Nothing)
  End Function

  ' Every hole collars on the drift outline and runs its 15 m; neighbouring toes stand just over
  ' the 3 m spacing apart.
  Private Shared Sub AssertFan(ring As Ring, count As Integer)
    Assert.Equal(count, ring.Holes.Count)
    For i As Integer = 0 To ring.Holes.Count - 1
      Dim h As Hole = ring.Holes(i)
      Assert.Equal(15.0, h.length, 6)
      Assert.True(System.Math.Abs(System.Math.Abs(h.Collar.x) - 2.5) < 0.000001 OrElse System.Math.Abs(h.Collar.z - 4.5) < 0.000001, h.Collar.ToString())
      If i > 0 Then
        Dim toeSpacing As Double = h.CalculateToeSpacing(ring.Holes(i - 1))
        Assert.InRange(toeSpacing, 2.999, 3.1)
      End If
    Next
  End Sub

  ' Constant elevation; the middle hole stands straight up from the pivot line's centre.
  <Fact>
  Public Sub GeneratesConstantElevationRing()
    Dim ring As Ring = GenerateRing(NewRig(), Fan(3), New Mesh() {})
    AssertFan(ring, 13)
    Assert.True(New Point3(0, 0, 19.5) = ring.Holes(6).Toe, ring.Holes(6).Toe.ToString())
  End Sub

  ' One fixed pivot half a metre right of the rig's centre; every hole passes through it.
  <Fact>
  Public Sub GeneratesFixedPivotRing()
    Dim rig As DrillRig = NewRig()
    rig.UseFixedPivots = True
    rig.FixedPivots = New List(Of Pivot) From {New Pivot(New Point2(0.5, 0))}
    Dim ring As Ring = GenerateRing(rig, Fan(3), New Mesh() {})
    AssertFan(ring, 13)
    Dim pivot As Point3 = ring.PivotPoints.Single()
    Assert.Equal(0.5, pivot.x, 6)
    Assert.Equal(1.5, pivot.z, 4)
    For Each h As Hole In ring.Holes
      Assert.True(Line.getDistance(pivot, New Line(h.Collar, h.Toe)) < 0.0001)
    Next
  End Sub

  ' Two fixed pivots a metre apart, six holes each: the left one fans to the left side, the right
  ' one to the right side, mirror images of each other.
  <Fact>
  Public Sub SplitsFanBetweenTwoFixedPivots()
    Dim rig As DrillRig = NewRig()
    rig.UseFixedPivots = True
    rig.FixedPivots = New List(Of Pivot) From {New Pivot(New Point2(-0.5, 0)) With {.MaximumHoleCount = 6}, New Pivot(New Point2(0.5, 0)) With {.MaximumHoleCount = 6}}
    Dim ring As Ring = GenerateRing(rig, Fan(3), New Mesh() {})
    Assert.Equal(12, ring.Holes.Count)
    For i As Integer = 0 To 5
      Dim left As Hole = ring.Holes(i), right As Hole = ring.Holes(11 - i)
      Assert.True(Line.getDistance(New Point3(-0.5, 0, 1.5), New Line(left.Collar, left.Toe)) < 0.0001)
      Assert.True(Line.getDistance(New Point3(0.5, 0, 1.5), New Line(right.Collar, right.Toe)) < 0.0001)
      Assert.Equal(-left.Toe.x, right.Toe.x, 6)
      Assert.Equal(left.Toe.z, right.Toe.z, 6)
      If i > 0 Then Assert.InRange(left.CalculateToeSpacing(ring.Holes(i - 1)), 2.999, 3.1)
    Next
  End Sub

  ' Parallel holes from three fixed pivots a metre apart keep to the caller's 8 m cap.
  <Fact>
  Public Sub CapsParallelHolesFromFixedPivots()
    Dim rig As DrillRig = NewRig()
    rig.UseFixedPivots = True
    rig.FixedPivots = New List(Of Pivot) From {New Pivot(New Point2(-1, 0)), New Pivot(New Point2(0, 0)), New Pivot(New Point2(1, 0))}
    Dim plane As New Plane3(New Point3(0, 0, 0), Vector3.North)
    Dim region As PivotingRegion2 = New DrillPlacementModule(rig, {Drift()}).SetupDrill(plane, 0, 0, New Point3(0, 0, 2), 0, False)
    Dim parameters As DrillingParameters = Fan(1)
    parameters.ParallelHoles = True
    Dim ring As Ring = RingGenerator.Create({Drift()}, New Mesh() {}, New Mesh() {}, rig).GenearateRing(parameters, plane, New Point3(0, 0, 1.5), Vector3.Up, region, False, 8, CancellationToken.None, Nothing)
    Assert.Equal({8.0, 8.0, 8.0}, ring.Holes.Select(Function(h) System.Math.Round(h.length, 6)))
  End Sub

  ' Contact meshes that the ring plane misses leave no ore to drill to unless contacts are ignored.
  <Fact>
  Public Sub RejectsContactsOutsideRingPlane()
    Dim rig As DrillRig = NewRig()
    rig.UseFixedPivots = True
    rig.FixedPivots = New List(Of Pivot) From {New Pivot(New Point2(0, 0))}
    Dim parameters As DrillingParameters = Fan(3)
    parameters.IgnoreContacts = False
    Assert.Throws(Of DrillingException)(Function() GenerateRing(rig, parameters, {Box(-5, 5, 20, 30, 0, 10)}))
  End Sub

  ' A line that crosses no void is drilled from its origin up to the length limit.
  <Fact>
  Public Sub DrillsFromLineOriginWithoutVoid()
    Dim generator As RingGenerator = RingGenerator.Create(New Mesh() {}, New Mesh() {}, New Mesh() {}, NewRig())
    Dim hole As Hole = generator.DrillHole(New Line(New Point3(0, 0, 1.5), Vector3.Up), 0.05, New Plane3(New Point3(0, 0, 0), Vector3.North), 10, True, False, 0, False, Nothing)
    Assert.Equal(10.0, hole.length, 6)
  End Sub

  ' The rig set up across the drift pivots 1.5 above the floor, and its pivot line stays the
  ' mast offsets inside the walls.
  <Fact>
  Public Sub PlacesDrillRigInDrift()
    Dim plane As New Plane3(New Point3(0, 0, 0), Vector3.North)
    Dim region As PivotingRegion2 = New DrillPlacementModule(NewRig(), {Drift()}).SetupDrill(plane, 0, 0, New Point3(0, 0, 2), 0, False)
    Dim ends As Tuple(Of Point3, Point3) = region.FindExtremePoints(Vector3.Up)
    Assert.Equal(1.5, ends.Item1.z, 3)
    Assert.Equal(1.5, ends.Item2.z, 3)
    Assert.Equal(4.0, Point3.distanceBetween(ends.Item1, ends.Item2), 2)
  End Sub

  ' Minimum offsets above the rig's own 0.5 keep the pivot line 1.0 and 0.8 inside the walls.
  <Fact>
  Public Sub SetupDrillKeepsMinimumWallOffsets()
    Dim plane As New Plane3(New Point3(0, 0, 0), Vector3.North)
    Dim region As PivotingRegion2 = New DrillPlacementModule(NewRig(), {Drift()}).SetupDrill(plane, 1.0, 0.8, New Point3(0, 0, 2), 0, False)
    Dim ends As Tuple(Of Point3, Point3) = region.FindExtremePoints(Vector3.Up)
    Assert.Equal(-1.5, ends.Item1.x, 2)
    Assert.Equal(1.7, ends.Item2.x, 2)
  End Sub

  ' Set up in place of the native rig, another rig pivots at its own 1 m height.
  <Fact>
  Public Sub SetsUpAlternateRigAtItsOwnPivotHeight()
    Dim other As DrillRig = NewRig()
    other.PivotPointHeight = 1
    Dim region As PivotingRegion2 = New DrillPlacementModule(NewRig(), {Drift()}).SetupDrill(New Plane3(New Point3(0, 0, 0), Vector3.North), 0, 0, New Point3(0, 0, 2), 0, other, False)
    Assert.Equal(1.0, region.FindExtremePoints(Vector3.Up).Item1.z, 3)
  End Sub

  ' A rig wider than the drift's reach, or taller than the drift, cannot be set up.
  <Fact>
  Public Sub RejectsDriftTooSmallForRig()
    Dim plane As New Plane3(New Point3(0, 0, 0), Vector3.North)
    Dim wide As DrillRig = NewRig()
    wide.Width = 6
    Assert.Throws(Of DrillingException)(Function() New DrillPlacementModule(wide, {Drift()}).SetupDrill(plane, 0, 0, New Point3(0, 0, 2), 0, False))
    Dim tall As DrillRig = NewRig()
    tall.Height = 5
    Assert.Throws(Of DrillingException)(Function() New DrillPlacementModule(tall, {Drift()}).SetupDrill(plane, 0, 0, New Point3(0, 0, 2), 0, False))
  End Sub

  ' The example slot pattern needs 200 mm and 300 mm holes; a rig with only 200 mm bits lacks 300.
  <Fact>
  Public Sub ChecksSlotDrillability()
    Dim rig As DrillRig = NewRig()
    rig.AvailableHoleDiameters.Add(New DrillRigHoleDiameter With {.HoleDiameter = 200})
    Dim pattern As SlotPattern = SlotPattern.Example()
    Assert.False(rig.IsSlotPatternDrillable(pattern))
    Assert.Equal({300.0}, rig.WhichSlotDiametersAreMissing(pattern))
    rig.AvailableHoleDiameters.Add(New DrillRigHoleDiameter With {.HoleDiameter = 300})
    Assert.True(rig.IsSlotPatternDrillable(pattern))
  End Sub

  ' The example slot placed across the drift at y = 0 and drilled 12 m up from the rig's pivot
  ' line at each pattern hole; then the pattern goes to a file and back.
  <Fact>
  Public Sub PlacesDrillsAndSavesSlot()
    Dim rig As DrillRig = NewRig()
    Dim reference As New PiecewiseLinearPath3(New Point3() {New Point3(0, -10, 1.5), New Point3(0, 10, 1.5)})
    Dim slots As New SlotModule(New DrillPlacementModule(rig, {Drift()}), RingGenerator.Create({Drift()}, New Mesh() {}, New Mesh() {}, rig), reference)
    Dim pattern As SlotPattern = SlotPattern.Example()
    Dim parameters As New SlotParameters With {.SlotPattern = pattern, .MaximumLength = 12}
    Dim slot As Slot = slots.PlaceSlot(New Plane3(New Point3(0, 0, 0), Vector3.North), Vector3.Up, parameters, 0, Nothing, False, False)
    Assert.Equal(29, slot.Holes.Count)
    For i As Integer = 0 To 28
      Dim h As Hole = slot.Holes(i)
      Assert.Equal(pattern.Holes(i).X, h.Collar.x, 6)
      Assert.Equal(4.5, h.Collar.z, 6)
      Assert.Equal(16.5, h.Toe.z, 6)
      Assert.True(h.IsSlotHole)
    Next

    Dim file As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".slot")
    SlotSaveObjectFactory.SaveToFile(pattern, file)
    Dim loaded As SlotPattern = SlotSaveObjectFactory.LoadFromFile(file)
    System.IO.File.Delete(file)
    Assert.Equal(pattern.Holes.Select(Function(p) Tuple.Create(p.X, p.Y, p.Radius, p.Loaded)), loaded.Holes.Select(Function(p) Tuple.Create(p.X, p.Y, p.Radius, p.Loaded)))
  End Sub

  ' A slot module made without a reference line drills the slot from a manual pivot
  ' region, to the maximum length or not.
  <Fact>
  Public Sub DrillsSlotFromManualRegionWithoutReferenceLine()
    Dim rig As DrillRig = NewRig()
    Dim slots As New SlotModule(New DrillPlacementModule(rig, {Drift()}), RingGenerator.Create({Drift()}, New Mesh() {}, New Mesh() {}, rig), Nothing)
    Dim mast As New List(Of System.Drawing.PointF) From {New System.Drawing.PointF(-0.2F, 1), New System.Drawing.PointF(-0.2F, -2), New System.Drawing.PointF(0.2F, -2), New System.Drawing.PointF(0.2F, 1)}
    Dim region As New PivotingRegion2(New DrillRigPlacementBoundary(New Point3(0, 0, 1.5), 0, 2.5, 2.5, 1.5, 1.5), 0.5, 0.5, mast, 2, 3)
    For Each toLength As Boolean In {True, False}
      Dim parameters As New SlotParameters With {.SlotPattern = SlotPattern.Example(), .MaximumLength = 12, .UseMaximumLength = toLength}
      Assert.Equal(29, slots.PlaceSlot(New Plane3(New Point3(0, 0, 0), Vector3.North), Vector3.Up, parameters, 0, region, False, False).Holes.Count)
    Next
  End Sub

  Private Shared Function StraightHole(collar As Point3, toe As Point3) As Hole
    Return HoleFactory.NewStraightHole(String.Empty, collar, toe, 0.05, False, String.Empty, False)
  End Function

  ' A vertical hole between two that lean out from collars half a metre away. The middle one is
  ' loaded first from the collar length; each outer one starts where it is LoadingDelta (1.5) from
  ' the middle one: 0.5 + 4 t / L = 1.5 gives t = L / 4.
  <Fact>
  Public Sub LoadsRingHolesApartFromLoadedNeighbours()
    Dim holes As New List(Of Hole) From {
      StraightHole(New Point3(-0.5, 0, 0), New Point3(-4.5, 0, 20)),
      StraightHole(New Point3(0, 0, 0), New Point3(0, 0, 20)),
      StraightHole(New Point3(0.5, 0, 0), New Point3(4.5, 0, 20))}
    Dim parameters As New LoadingParameters With {.Explosive = New Explosive(), .ChargeRadius = 0.04, .MinCollarLength = 1, .LoadingDelta = 1.5,
                                                  .MinChargeLength = 1, .MaximumChargeLength = 6, .MinimumInertDeckLength = 2}
    Call New LoadingModule4().LoadHoles(holes, parameters)
    Dim length As Double = System.Math.Sqrt(416)
    Assert.Equal(1.0, holes(1).Charges.Single().From, 6)
    Assert.Equal(20.0, holes(1).Charges.Single().To, 6)
    For Each outer As Hole In {holes(0), holes(2)}
      Dim c As Charge = outer.Charges.Single()
      Assert.Equal(length / 4, c.From, 4)
      Assert.Equal(length, c.To, 6)
      Assert.Equal(0.04, c.Radius)
    Next
  End Sub

  ' Decked: a 30 m hole with 3 m collar length holds 6 m charges under 2 m inert decks from the toe
  ' up, and a last short charge down to the collar length. A breakthrough hole keeps its plug.
  <Fact>
  Public Sub DecksLongHoleAndKeepsBreakthroughPlug()
    Dim parameters As New LoadingParameters With {.Explosive = New Explosive(), .ChargeRadius = 0.04, .MinCollarLength = 3, .LoadingDelta = 1,
                                                  .MinChargeLength = 1, .MaximumChargeLength = 6, .MinimumInertDeckLength = 2, .Decked = True, .PlugDistance = 0.5}
    Dim hole As Hole = StraightHole(New Point3(0, 0, 0), New Point3(0, 0, 30))
    Call New LoadingModule4().LoadHoles(New List(Of Hole) From {hole}, parameters)
    Assert.Equal({Tuple.Create(24.0, 30.0), Tuple.Create(16.0, 22.0), Tuple.Create(8.0, 14.0), Tuple.Create(3.0, 6.0)},
                 hole.Charges.Select(Function(c) Tuple.Create(System.Math.Round(c.From, 6), System.Math.Round(c.To, 6))))

    Dim through As Hole = HoleFactory.NewStraightHole(String.Empty, New Point3(0, 0, 0), New Point3(0, 0, 10), 0.05, True, String.Empty, False)
    parameters.Decked = False
    Call New LoadingModule4().LoadHoles(New List(Of Hole) From {through}, parameters)
    Assert.Equal(3.0, through.Charges.Single().From, 6)
    Assert.Equal(9.5, through.Charges.Single().To, 6)
  End Sub

  Private Shared Function Priming(start As PrimingParameters.PrimerPlacementStart) As PrimingParameters
    ' PrimeCharges works on a copy made through the stream, which writes the texts of the primer and
    ' detonator.
    Dim primer As New Primer With {.ID = "P", .PrimerType = "", .Datasource = "", .Comments = "", .FumeClass = "", .ManufacturerName = "", .MiningMethod = ""}
    Dim detonator As New Detonator With {.ID = "D", .ManufacturerName = "", .MiningMethod = "", .DataSource = "", .Comments = "", .PhysicalDetonatorColorDescription = ""}
    Return New PrimingParameters With {.Primer = primer, .Detonator = detonator, .MaxPrimerSpacing = 5, .DistanceToEndOfCharge = 0.5,
                                       .MinimumDistanceToVoid = 1, .NumberOfPrimers = 1, .NumberOfDetonators = 1, .StartPosition = start}
  End Function

  ' An 18 m charge primed from the toe end every 5 m, starting half a metre in.
  <Fact>
  Public Sub PrimesChargeFromToe()
    Dim hole As Hole = StraightHole(New Point3(0, 0, 0), New Point3(0, 0, 20))
    hole.addCharge(New Charge(hole.Polyline.CloneSection(2, 20), New Explosive(), 0.04))
    Call New PrimingModule().PrimeCharges(hole.Charges, Priming(PrimingParameters.PrimerPlacementStart.Toe))
    Assert.Equal({0.5, 5.5, 10.5, 15.5}, hole.Charges(0).primingPoints.Select(Function(pp) pp.relativePosition).OrderBy(Function(x) x))
  End Sub

  ' A charge of a blast too short for the end distance cannot be primed by the rules.
  <Fact>
  Public Sub RejectsUnprimableChargeInBlast()
    Dim hole As Hole = StraightHole(New Point3(0, 0, 0), New Point3(0, 0, 20))
    hole.addCharge(New Charge(hole.Polyline.CloneSection(19.7, 20), New Explosive(), 0.04))
    Call New PrimingModule().PrimeCharges(hole.Charges, Priming(PrimingParameters.PrimerPlacementStart.Toe))
    Assert.Empty(hole.Charges(0).primingPoints)
    hole.Charges(0).BlastId = 1
    Assert.Throws(Of ViolatePrimingException)(Sub() Call New PrimingModule().PrimeCharges(hole.Charges, Priming(PrimingParameters.PrimerPlacementStart.Collar)))
  End Sub

  ' Primed from the toe every 5.8 m, the 18 m charge gets no primer past 17.5 m, where
  ' the half-metre end distance begins.
  <Fact>
  Public Sub KeepsLastPrimerWithinEndDistance()
    Dim hole As Hole = StraightHole(New Point3(0, 0, 0), New Point3(0, 0, 20))
    hole.addCharge(New Charge(hole.Polyline.CloneSection(2, 20), New Explosive(), 0.04))
    Dim parameters As PrimingParameters = Priming(PrimingParameters.PrimerPlacementStart.Toe)
    parameters.MaxPrimerSpacing = 5.8
    Call New PrimingModule().PrimeCharges(hole.Charges, parameters)
    Assert.Equal({0.5, 6.3, 12.1}, hole.Charges(0).primingPoints.Select(Function(pp) System.Math.Round(pp.relativePosition, 6)).OrderBy(Function(x) x))
  End Sub

  ' Priming parameters stored without a fractional list, as only a False flag, load.
  <Fact>
  Public Sub LoadsPrimingWithoutFractionalList()
    Dim stream As New System.IO.MemoryStream()
    Dim writer As New System.IO.BinaryWriter(stream)
    writer.Write(5) : writer.Write(5.0) : writer.Write(0.5) : writer.Write(1.0) : writer.Write(0)
    writer.Write(False) : writer.Write(False) : writer.Write(1) : writer.Write(1) : writer.Write(False)
    stream.Position = 0
    Assert.Equal(5.0, New PrimingParameters(stream).MaxPrimerSpacing)
    Assert.Equal(stream.Length, stream.Position)
  End Sub

  ' A reference line running north then east sets the start and end azimuths; the layout
  ' survives its binary copy and its save object, and the reference line stays with the save object.
  <Fact>
  Public Sub KeepsStopeLayout()
    Dim layout As New StopeLayoutParameters With {.Burden = New List(Of Double) From {2.5, 3}, .StartDumpDegrees = 80, .EndDumpDegrees = 70,
                                                  .UseRingLimit = True, .RingLimit = 12}
    layout.ReferenceLine = New PiecewiseLinearPath3(New Point3() {New Point3(0, 0, 0), New Point3(0, 10, 0), New Point3(10, 10, 0)})
    layout.StartOffset = 4
    layout.EndOffset = 3
    Assert.Equal(0.0, layout.StartAzimuth, 9)
    Assert.Equal(90.0, layout.EndAzimuthDegrees, 9)

    For Each copy As StopeLayoutParameters In {layout.Clone(), StopeLayoutParameters.LoadFromSaveObject(layout.GetDataSaveObject())}
      Assert.Equal({2.5, 3.0}, copy.Burden)
      Assert.Equal(Tuple.Create(4.0, 3.0, 0.0, 90.0, 12), Tuple.Create(copy.StartOffset, copy.EndOffset, copy.StartAzimuth, copy.EndAzimuthDegrees, copy.RingLimit))
      Assert.Equal(80.0, copy.StartDumpDegrees, 9)
      Assert.Equal(70.0, copy.EndDumpDegrees, 9)
    Next
    Assert.Null(layout.Clone().ReferenceLine)
    Assert.Equal(20.0, StopeLayoutParameters.LoadFromSaveObject(layout.GetDataSaveObject()).ReferenceLine.Length, 9)
  End Sub

  ' The offsets never add up to more than the reference line; a shorter line clears them.
  <Fact>
  Public Sub KeepsStopeOffsetsWithinReferenceLine()
    Dim layout As New StopeLayoutParameters
    layout.ReferenceLine = New PiecewiseLinearPath3(New Point3() {New Point3(0, 0, 0), New Point3(0, 20, 0)})
    layout.StartOffset = 15
    layout.EndOffset = 10
    Assert.Equal(10.0, layout.StartOffset, 9)
    Assert.Equal(10.0, layout.EndOffset, 9)
    layout.ReferenceLine = New PiecewiseLinearPath3(New Point3() {New Point3(0, 0, 0), New Point3(0, 5, 0)})
    Assert.Equal(0.0, layout.StartOffset)
    Assert.Equal(0.0, layout.EndOffset)
  End Sub

  ' A 10 m charge of an explosive at its ideal 5000 m/s in its own ring, primed half a metre from
  ' the toe end at the given time (s).
  Private Shared Function PrimedCharge(x As Double, time As Double) As Charge
    Dim ring As New Ring(x.ToString())
    Dim hole As Hole = StraightHole(New Point3(x, 0, 0), New Point3(x, 0, 12))
    ring.Holes.Add(hole)
    Dim explosive As New Explosive With {.LoadedDensity = 1.2, .VODParameters = New VODParameters With {.CriticalDiameter = 20, .IdealDiameter = 50, .CriticalVelocity = 3000, .IdealVelocity = 5000}}
    Dim c As New Charge(hole.Polyline.CloneSection(2, 12), explosive, 0.04)
    hole.addCharge(c)
    c.primingPoints.Add(New PrimingPoint(0.5, c, New Primer(), New Detonator(), 1, 1) With {.PrimeTime = time})
    Return c
  End Function

  ' Two rings fired 25 ms apart; the blast lasts from the first primer to the end of the last
  ' charge's detonation (9.5 m at 5000 m/s), and holds two 10 m charges of 0.04 m radius at 1.2.
  <Fact>
  Public Sub GroupsRingsIntoBlast()
    Dim blast As New Blast With {.TimingParameters = New TimingParameters With {.InterrowDelay = 0.025, .StartDelay = 0.01}}
    blast.Charges.Add(PrimedCharge(0, 0))
    blast.Charges.Add(PrimedCharge(3, 0.025))
    Assert.Equal(2.0, blast.RingCount)
    Assert.Equal(0.025 + 9.5 / 5000, blast.Duration, 9)
    Assert.Equal(2 * System.Math.PI * 0.04 ^ 2 * 10 * 1200, blast.MassOfExplosives, 6)
    Dim timing As TimingParameters = blast.TimingParameters.Clone()
    Assert.Equal(Tuple.Create(0.025, 0.01), Tuple.Create(timing.InterrowDelay, timing.StartDelay))
  End Sub

  ' The duration read on an empty blast follows the charges added once ChangesMade is
  ' called, and a blast written to a stream reads back with its timing.
  <Fact>
  Public Sub BlastDurationFollowsChangesAndReadsBack()
    Dim blast As New Blast With {.ID = "B1", .TimingParameters = New TimingParameters With {.InterrowDelay = 0.025, .StartDelay = 0.01}}
    Assert.Equal(0.0, blast.Duration)
    blast.Charges.Add(PrimedCharge(0, 0))
    blast.ChangesMade()
    Assert.Equal(9.5 / 5000, blast.Duration, 9)
    Dim stream As New System.IO.MemoryStream()
    blast.WriteToStream(stream, iRing.Aegis.Base.Version.Current)
    stream.Seek(0, System.IO.SeekOrigin.Begin)
    Dim loaded As New Blast(stream)
    Assert.Equal(Tuple.Create("B1", 0.025, 0.01), Tuple.Create(loaded.ID, loaded.TimingParameters.InterrowDelay, loaded.TimingParameters.StartDelay))
  End Sub

  ' Timing saved for the extended release leaves out the start delay, which came later; older
  ' releases cannot be written at all.
  <Fact>
  Public Sub SavesTimingByRelease()
    Dim timing As New TimingParameters With {.InterholeDelay = 0.005, .InterrowDelay = 0.025, .StartDelay = 0.01, .TimeAtBeginningOfPreviousRing = True}
    Dim stream As New System.IO.MemoryStream()
    timing.writeToStream(stream, iRing.Aegis.Base.Version.AtiSiriusExtend)
    stream.Seek(0, System.IO.SeekOrigin.Begin)
    Dim loaded As New TimingParameters(stream)
    Assert.Equal(Tuple.Create(0.005, 0.025, 0.0, True), Tuple.Create(loaded.InterholeDelay, loaded.InterrowDelay, loaded.StartDelay, loaded.TimeAtBeginningOfPreviousRing))
    Assert.Equal(stream.Length, stream.Position)
    Assert.Throws(Of iRing.Utilities.Serialization.Binary.VersionToWriteNotSupportedException)(Sub() timing.writeToStream(New System.IO.MemoryStream(), iRing.Aegis.Base.Version.ReleaseNumber3))
  End Sub

  ' A pivot region 5 wide: dragging its left edge 9 m right stops where the region keeps the rig's
  ' 2 m width; its copy through the stream keeps every limit.
  <Fact>
  Public Sub MovesPivotRegionWithinMinimumWidth()
    Dim mast As New List(Of System.Drawing.PointF) From {New System.Drawing.PointF(-0.2F, 1), New System.Drawing.PointF(-0.2F, -2), New System.Drawing.PointF(0.2F, -2), New System.Drawing.PointF(0.2F, 1)}
    Dim region As New PivotingRegion2(New DrillRigPlacementBoundary(New Point3(0, 0, 1.5), 0, 2.5, 2.5, 1.5, 1.5), 0.5, 0.5, mast, 2, 3)
    Dim ends As Tuple(Of Point3, Point3) = region.FindExtremePoints(Vector3.Up)
    Assert.Equal(-2.0, ends.Item1.x, 9)
    Assert.Equal(2.0, ends.Item2.x, 9)
    Dim moved As PivotingRegion2 = region.MoveControlPoint(0, New Vector3(9, 0, 0))
    ends = moved.FindExtremePoints(Vector3.Up)
    Assert.Equal(1.0, ends.Item1.x, 9)
    Assert.Equal(2.0, ends.Item2.x, 9)
    Assert.True(moved.Clone().EqualValue(moved))
    Assert.False(moved.Clone().EqualValue(region))
  End Sub
End Class
