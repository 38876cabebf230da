Imports System.IO
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Core.Break
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Distributions
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.FragmentationCalculation

''' <summary>
''' xUnit runs the test classes that share the "Licensed" collection one after another, never in
''' parallel with each other.
''' </summary>
<Collection("Licensed")>
Public Class BreakTests

  ' ANFO (ideal VOD 4102.8 m/s at 0.8 g/cc) in a 102 mm hole; rock 2.7 g/cc, Vp 5196, Vs 3000, STS 10 MPa.
  Private Shared Function Anfo(diameter As Double) As LoadedExplosive
    ' Every call builds a fresh product and loaded charge, so no test sees changes another test
    ' made to them.
    Return LoadedExplosiveFactory.ConstructLoadedExplosive(AnfoProduct(), diameter)
  End Function

  Private Shared Function AnfoProduct() As Explosive
    ' Slope, intercept, m and n terms, velocity parameter, critical and ideal diameters (38.1 and
    ' 304.8 mm) and density 0.8 together drive the velocity-versus-diameter curve that
    ' AutoCalculateVelocities fills in next.
    Dim vod As New VODParameters With {.Name = "ANFO", .Vi_Slope = 3871, .Vi_Intercept = 4877, .m_Term = 3, .n_Term = 3.86,
      .VelocityParameter = 2133.6, .CriticalDiameter = 38.1, .IdealDiameter = 304.8, .Density = 0.8}
    vod.AutoCalculateVelocities()
    ' Density 0.8 here matches the VOD parameters; the charge-per-metre figures in the Klein field
    ' test rest on it.
    Return New Explosive("Acme", 1, "ANFO", "UG", "Lab", "", "1", True, -10, 40, Double.NaN, 0.8, 1, 0.94, 880, False, 0, 0, 0, True, "", Drawing.Color.Blue, vod)
  End Function

  Private Shared Function Granite(sts As Double) As Rock
    ' Wraps one value in a one-element data set, so each rock property has a single sample.
    Dim ds = Function(v As Double) New AnnotatedDataSet(New List(Of Double) From {v})
    Dim r As New Rock With {.DensityDataSet = ds(2.7), .PWaveVelocityDataSet = ds(5196), .SWaveVelocityDataSet = ds(3000), .StaticTensileStrength = sts, .MR = 1,
      .Name = "Granite", .RockType = "", .DataSource = "", .Comments = "", .MineLocation = "", .OreBody = "", .Level = "", .RockAlias = ""}
    ' Runs after every property is set, so the rock returned carries results computed from these
    ' final values.
    Rock.UpdateCalculations(r)
    Return r
  End Function

  ' Radii, volumes, tonnage, powder factor and equivalent pattern for a 3.5 m x 2.8 m pattern.
  <Fact>
  Public Sub BreakModelOfOnePattern()
    Dim ex = Anfo(102)
    Dim bm = BreakModelFactory.ConstructBreakModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(10), ex)
    Assert.Equal(4102.8, ex.DetonationVelocity, 6)
    Assert.Equal(3.44761, ex.DetonationPressure, 4)
    ' 0.102/(2*sqrt 2) * sqrt((3447.6 - 369.08)/369.08 / 0.60656 * 4102.8/5196)
    Assert.Equal(0.118834, bm.RadialBreakModel.CrushZoneRadius, 5)
    ' The length is asserted as 2.8 × 4102.8 / 5196 ≈ 2.211 m: the pattern's 2.8 scaled by
    ' detonation velocity over P-wave velocity.
    Assert.Equal(2.8 / 5196 * 4102.8, bm.UnitCharge.Length, 9)
    Assert.Equal(14.4527, bm.UnitCharge.Weight, 3)
    Dim r = bm.RadialBreakModel.PatternBreakRadius
    ' The break volume is the unit charge length times the area of the break circle, and the
    ' tonnage below is that volume times the rock density 2.7.
    Assert.Equal(bm.UnitCharge.Length * Math.PI * r * r, bm.PatternBreakVolume, 9)
    Assert.Equal(bm.PatternBreakVolume * 2.7, bm.PatternBreakTonnage, 9)
    Assert.Equal(bm.UnitCharge.Weight / bm.PatternBreakTonnage, bm.PatternBreakMassPowderFactor, 9)
    Dim eq = bm.PatternBreakEquivalentPattern
    ' The equivalent pattern covers the break circle's area. With spacing/burden fixed at 1.25
    ' (3.5/2.8), burden = r·√(π/1.25).
    Assert.Equal(Math.PI * r * r, eq.EquivalentBurden * eq.EquivalentSpacing, 9)
    Assert.Equal(1.25, eq.EquivalentSpacing / eq.EquivalentBurden, 9)
  End Sub

  <Fact>
  Public Sub BreakModelFactoryRejectsWhatCannotBreak()
    Dim ex = Anfo(102)
    Dim rock = Granite(10)
    ' Expected Nothing from a 30 mm hole, from the pattern's two sizes given in swapped order, and
    ' from a rock with zero tensile strength.
    Assert.Null(BreakModelFactory.ConstructBreakModel(BasicPatternFactory.CreateBasicPattern(30, 3.5, 2.8), rock, ex))
    Assert.Null(BreakModelFactory.ConstructBreakModel(BasicPatternFactory.CreateBasicPattern(102, 2.8, 3.5), rock, ex))
    Assert.Null(BreakModelFactory.ConstructBreakModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(0), ex))
    Assert.Null(BreakModelFactory.ConstructBreakModel(102, Double.NaN, rock, ex))
    Assert.Null(BreakModelFactory.ConstructBreakModel(102, 0.9, rock, ex))
    Assert.Null(BasicPatternFactory.CreateBasicPattern(Double.NaN, 3.5, 2.8))
    ' Spacing 6 at ratio 1.5 gives burden 6 / 1.5 = 4.
    Assert.Equal(4.0, BasicPatternFactory.CreatePatternFromSpacingAndRatio(102, 6, 1.5).Burden, 12)
    ' Built from the hole alone, the model still has the crush zone radius but a zero-length unit
    ' charge.
    Dim holeOnly = BreakModelFactory.ConstructBreakModel(102, rock, ex)
    Assert.Equal(0.118834, holeOnly.RadialBreakModel.CrushZoneRadius, 5)
    Assert.Equal(0.0, holeOnly.UnitCharge.Length)
  End Sub

  <Fact>
  Public Sub VaryingBreakModelsScaleOnlyTheTensileStrength()
    Dim bm = BreakModelFactory.ConstructBreakModel(102, 1.25, Granite(10), Anfo(102))
    ' Five models come back, and the given model itself is one of them.
    Dim models = BreakModel2.VaryingBreakModels(bm)
    Assert.Equal(5, models.Count)
    Assert.Contains(bm, models.Values)
    ' 7 and 13 are 10 minus and plus 3, so the outermost variants move the tensile strength 30%
    ' either way. The stronger rock breaks a smaller radius.
    Assert.Equal(7.0, models("StrengthMinus2StdDev_MinusStrain").Rock.StaticTensileStrength, 9)
    Assert.Equal(13.0, models("StrengthPlus2StdDev_PlusStrain").Rock.StaticTensileStrength, 9)
    Assert.True(models("StrengthPlus2StdDev_PlusStrain").RadialBreakModel.MaximumBreakRadius < bm.RadialBreakModel.MaximumBreakRadius)
    ' The base model's rock keeps its strength, so the variants change copies and not the rock
    ' passed in.
    Assert.Equal(10.0, bm.Rock.StaticTensileStrength, 9)
  End Sub

  ' Weight-scaled attenuation with slope 1.6, its reflection at the free face and the hyperbolic break.
  <Fact>
  Public Sub AttenuationReflectionAndHyperbolicBreak()
    Dim model = AttenuationReflectionFactory.ConstructReflectionModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(10), Anfo(102), True, 1.6)
    Dim line = model.ReflectionLine
    Dim curve = line.DefaultCurve
    ' With weight scaling, the free face sits at 2.8 / √14.45272 ≈ 0.7365, using the unit charge
    ' weight asserted in BreakModelOfOnePattern.
    Assert.Equal(2.8 / Math.Sqrt(14.45272), curve.FreeFace, 5)
    ' At the borehole wall the stress is 3447.61, the detonation pressure 3.44761 expressed in
    ' thousandths.
    Assert.Equal(3447.61, curve.getStressAt(curve.SDBoreholeWall), 1)
    Assert.Equal(5.67777, curve.FreeFaceStress, 4)
    ' The reflected curve starts at the free-face stress of the direct curve.
    Assert.Equal(curve.FreeFaceStress, line.ReflectionCurve.getStressAt(curve.FreeFace), 9)
    Assert.Equal(0.434159, line.DTSIntersectFromFreeFace, 5)
    Dim hb = model.ConstructHyperbolicBreakModel()
    ' 1.65053 is 0.434159 × √14.45272, the scaled intersect distance turned back into metres.
    Assert.Equal(1.65053, hb.ReflectionDistance, 4)
    Assert.Equal(61.0366, hb.BreakoutAngle, 3)
    Assert.Equal(3.30746, hb.BreakArea, 4)
    Assert.Equal(hb.BreakArea * model.UnitCharge.Length * 2.7, hb.Tonnage, 9)
    Assert.Equal(2.5, model.StressToVelocity(model.VelocityToStress(2.5)), 12)
    ' One unit of velocity maps to density 2700 times P-wave velocity 5196, the
    ' stress–particle-velocity relation σ = ρ·c·v.
    Assert.Equal(2700 * 5196, model.VelocityToStress(1), 6)
  End Sub

  <Fact>
  Public Sub AttenuationRulesAndFits()
    Dim p = BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8)
    ' A zero attenuation slope yields no model.
    Assert.Null(AttenuationReflectionFactory.ConstructReflectionModel(p, Granite(10), Anfo(102), True, 0))
    Dim custom = AttenuationReflectionFactory.ConstructReflectionModel(p, Granite(10), Anfo(102), False, 1.6, True, 2.0)
    ' A custom wall stress of 2.0 shows up as 2000 at the wall, the same ×1000 as the default
    ' 3.44761 → 3447.61.
    Assert.Equal(2000.0, custom.ReflectionLine.DefaultCurve.getStressAt(custom.ReflectionLine.DefaultCurve.SDBoreholeWall), 6)
    Dim flat As New AttenuationLine With {.BValue = 1.6, .KValue = 1000}
    ' A bare line with only B and K set gives no reflected curve.
    Assert.Null(flat.Reflect())
    Assert.Equal(4.0, flat.getSDAt(flat.getStressAt(4.0)), 9)
    Dim fitted As New AttenuationReflectionLine()
    ' The points lie exactly on 1000·x^−1.6 at x = 1, 2 and 5, so the fit should recover B = 1.6
    ' and K = 1000.
    fitted.DataPoints = {1.0, 2.0, 5.0}.Select(Function(x) New Point3(x, 1000 * x ^ -1.6, 0)).ToList()
    Assert.Equal(1.6, fitted.DefaultCurve.BValue, 4)
    Assert.Equal(1000.0, fitted.DefaultCurve.KValue, 1)
    Dim copy = custom.ReflectionLine.Clone()
    Assert.Equal(custom.ReflectionLine, copy)
  End Sub

  ' A custom 3 GPa wall stress moves the tensile intersect and the hyperbolic break with it.
  <Fact>
  Public Sub CustomWallStressMovesIntersectsAndBreak()
    Dim custom = AttenuationReflectionFactory.ConstructReflectionModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(10), Anfo(102), True, 1.6, True, 3.0)
    ' The direct curve meets the tensile strength at a scaled distance (3 / 3.44761) ^ (1 / 1.6) times
    ' the default model's, which lies 0.434159 from the free face.
    Dim ff = custom.ReflectionLine.DefaultCurve.FreeFace
    ' Stress falls as K·SD^−1.6, so scaling the wall stress by 3/3.44761 ≈ 0.870 moves the tensile
    ' intersect distance by 0.870^(1/1.6) ≈ 0.917. That turns 0.7365 − 0.434159 ≈ 0.302 into ≈
    ' 0.277, so fromFace ≈ 0.459.
    Dim fromFace = ff - (ff - 0.434159) * (3 / 3.44761) ^ (1 / 1.6)
    Assert.Equal(fromFace, custom.ReflectionLine.DTSIntersectFromFreeFace, 5)
    Assert.Equal(fromFace * Math.Sqrt(14.45272), custom.ConstructHyperbolicBreakModel().ReflectionDistance, 4)
  End Sub

  ''' <summary>
  ''' The same 4×4 identity is passed as both transforms, so model and world coordinates coincide.
  ''' </summary>
  Private Shared ReadOnly Identity As Double(,) = {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}

  ' Ore cube 0.3..3.7 around a void cube 1.1..2.9, in 1 m voxels; a 4 m ANFO charge hangs at x 0.5, y 0.8.
  Private Shared Function OreAroundVoid() As VoxelRockDefinition
    ' The smaller box comes first and the enclosing box second; voxels are 1.0 m.
    Dim vrd As New VoxelRockDefinition({Box(1.1, 2.9, 1.1, 2.9, 1.1, 2.9)}, {Box(0.3, 3.7, 0.3, 3.7, 0.3, 3.7)}, 1.0, Identity, Identity, False)
    vrd.compute()
    Return vrd
  End Function

  Private Shared Function HangingCharge(radius As Double) As Charge
    Return New Charge(New Polyline(New List(Of Point3) From {New Point3(0.5, 0.8, 3.5), New Point3(0.5, 0.8, -0.5)}), AnfoProduct(), radius)
  End Function

  ' A Klein energy field over a voxel rock model, with its progress events.
  <Fact>
  Public Sub KleinFieldOverVoxelRock()
    Dim vrd = OreAroundVoid()
    Assert.True(vrd.Computed)
    ' Each axis of the computed model has 6 voxels.
    Assert.Equal({6, 6, 6}, {vrd.XRes, vrd.YRes, vrd.ZRes})
    Dim slice = vrd.unpackSlice(2)
    ' Across x, this slice row reads 2, 1, 0, 0, 1, 2, symmetric about the middle of the boxes.
    Assert.Equal({2S, 1S, 0S, 0S, 1S, 2S}, Enumerable.Range(0, 6).Select(Function(x) slice(x, 2)).ToArray())
    Dim ms As New MemoryStream
    vrd.writeToStream(ms)
    ms.Position = 0
    ' A model read back from the stream gives the same slice as the one written.
    Assert.Equal(slice, New VoxelRockDefinition(ms).unpackSlice(2))
    Dim builder As New KleinFieldBuilder(vrd, {HangingCharge(0.05)})
    Dim ratios As New List(Of Double)
    AddHandler builder.Progress, Sub(r) ratios.Add(r)
    Dim field = builder.Compute(Threading.CancellationToken.None)
    ' 6 × 6 × 6 = 216 values, one per voxel, in the order x + 6·y + 36·z.
    Assert.Equal(216, field.Length)
    Assert.Equal(1.0, ratios.Last(), 12)
    ' Six progress reports arrive, the last one 1.0.
    Assert.Equal(6, ratios.Count)
    ' Flat index 86 is voxel (2, 2, 2), where the slice above reads 0; its field value is NaN.
    Assert.True(Single.IsNaN(field(2 + 6 * 2 + 36 * 2)))
    ' cell (2.5, 0.8, 1.5): 2 m off the axis, 2 m below the collar of a 4 m charge of 6.283 kg/m
    Assert.Equal(3 * 6.2832 / 16 * (2 / Math.Sqrt(8) + 2 / Math.Sqrt(8)), field(3 + 6 * 1 + 36 * 2), 3)
    Assert.False(builder.Errors)
  End Sub

  <Fact>
  Public Sub FieldBuildersRefuseWhatTheyCannotEvaluate()
    Dim vrd = OreAroundVoid()
    Dim charges = {HangingCharge(0.01)}
    Dim holmberg As New HolmbergFieldBuilder(vrd, charges, New Dictionary(Of Tuple(Of String, Double), Tuple(Of Double, Double, Double)))
    ' The Holmberg map is empty, so looking up the charge's parameters throws.
    Assert.Throws(Of KeyNotFoundException)(Function() holmberg.Compute(Threading.CancellationToken.None))
    Dim liu As New LiuFieldBuilder2(vrd, charges, 1, 1, 1, 1, 1, 1, Granite(10))
    ' With these all-1 inputs, the Liu builder fails with its VOD exception.
    Assert.Throws(Of LiuFieldBuilder2.LiuFieldBuilderVODException)(Function() liu.Compute(Threading.CancellationToken.None))
    Dim cancelled As New Threading.CancellationToken(True)
    ' The token is already cancelled, so Compute stops at once.
    Assert.ThrowsAny(Of OperationCanceledException)(Function() New KleinFieldBuilder(vrd, charges).Compute(cancelled))
    Dim idle As New VoxelRockDefinition({Box(1.1, 2.9, 1.1, 2.9, 1.1, 2.9)}, {Box(0.3, 3.7, 0.3, 3.7, 0.3, 3.7)}, 1.0, Identity, Identity, True)
    Assert.ThrowsAny(Of OperationCanceledException)(Sub() idle.compute(cancelled))
    Assert.False(idle.Computed)
    ' Uncomputed after the cancelled run, this model reports 5 voxels in y, against the 6 after
    ' compute in OreAroundVoid.
    Assert.Equal(5, idle.YRes)
  End Sub

  ' The cell on the collar of a Holmberg charge stays finite, its axis distance held at
  ' the charge radius as on the rest of the hole.
  <Fact>
  Public Sub HolmbergCollarCellStaysFinite()
    Dim charge = HangingCharge(0.05)
    ' The map is keyed by explosive ID and charge radius, and holds three numbers per key.
    Dim map As New Dictionary(Of Tuple(Of String, Double), Tuple(Of Double, Double, Double)) From {{Tuple.Create(charge.Explosive.ID, 0.05), Tuple.Create(700.0, 0.7, 1.5)}}
    Dim field = New HolmbergFieldBuilder(OreAroundVoid(), {charge}, map).Compute(Threading.CancellationToken.None)
    ' cell (0.5, 0.8, 3.5) is the collar
    Assert.False(Single.IsInfinity(field(1 + 6 * 1 + 36 * 4)))
  End Sub

  ' The rock box spans its voxels whole, and a column that crosses an open sheet draws
  ' as an error in the slice image.
  <Fact>
  Public Sub VoxelBoxIsWholeAndErrorColumnsDraw()
    Dim vrd = OreAroundVoid()
    ' The box ends exactly a whole number of voxels from its minimum on each axis.
    Assert.Equal(vrd.XMin + vrd.XRes * vrd.Delta, vrd.XMax, 9)
    Assert.Equal(vrd.ZMin + vrd.ZRes * vrd.Delta, vrd.ZMax, 9)
    ' Two triangles form a flat square at z = 2 that encloses no volume.
    Dim sheet As New Mesh(New List(Of Point3) From {New Point3(1, 1, 2), New Point3(3, 1, 2), New Point3(3, 3, 2), New Point3(1, 3, 2)},
                          New List(Of TrianglePointIndexSet) From {New TrianglePointIndexSet(0, 1, 2), New TrianglePointIndexSet(0, 2, 3)})
    Dim open As New VoxelRockDefinition({sheet}, {Box(0.3, 3.7, 0.3, 3.7, 0.3, 3.7)}, 1.0, Identity, Identity, False)
    open.compute()
    Using bmp = open.unpackSliceAsBitmap(2)
      ' The slice image is ZRes pixels high.
      Assert.Equal(open.ZRes, bmp.Height)
    End Using
  End Sub

  Private Shared Function Doubles(ParamArray values As Double()) As MemoryStream
    Dim ms As New MemoryStream
    Dim bw As New BinaryWriter(ms)
    For Each v In values
      bw.Write(v)
    Next
    ' Rewound so that the constructor reads from the first double.
    ms.Position = 0
    Return ms
  End Function

  ' Distributions loaded from the stream layout their writeToStream writes.
  <Fact>
  Public Sub WeibullCurvesLoadFromStreamAndEvaluate()
    ' The assertions fit F = 1 − 2^−(x/100)^2: at 100 this gives 0.5, and at 200 it gives 1 − 2^−4
    ' = 0.9375.
    Dim w As New Weibull(Doubles(100, 2))
    Assert.Equal(0.5, w.evaluateCumulative(100), 12)
    Assert.Equal(0.9375, w.evaluateCumulative(200), 12)
    ' Both parts equal 0.5 at their shared size of 100, so any weighted mix, here 0.6 and 0.4, is
    ' also 0.5 there.
    Dim dw As New DoubleWeibull(Doubles(100, 2, 100, 1, 0.6, 0.4))
    Assert.Equal(0.5, dw.evaluateCumulative(100), 12)
    Dim ms As New MemoryStream
    dw.writeToStream(ms, iRing.Aegis.Base.Version.Final)
    ms.Position = 0
    ' Evaluated at 37, the written and reread distribution gives the same value, which checks that
    ' the layout round-trips.
    Assert.Equal(dw.evaluateCumulative(37), New DoubleWeibull(ms).evaluateCumulative(37), 12)
  End Sub

  <Fact>
  Public Sub ArbitraryDistributionBinsClampAndReject()
    ' 4 bins over 0.4 m, divisor 10, scale 1: cumulative 0.1, 0.3, 0.6, 1.0
    Dim ms As New MemoryStream
    Dim bw As New BinaryWriter(ms)
    bw.Write(4) : bw.Write(0.4) : bw.Write(10) : bw.Write(1.0)
    For Each h In {1.0, 2.0, 3.0, 4.0}
      bw.Write(h)
    Next
    ms.Position = 0
    Dim a As New ArbitraryDistribution(ms)
    ' The span 0.4 over 4 bins gives 100-wide bins. 150 falls in the second bin, whose cumulative
    ' is 0.3, and 250 in the third, whose height 3/10 is 0.3.
    Assert.Equal(0.3, a.evaluateCumulative(150), 12)
    Assert.Equal(1.0, a.evaluateCumulative(5000), 12)
    Assert.Equal(0.0, a.evaluateCumulative(-1), 12)
    ' Sizes beyond the last bin clamp to 1, and negative sizes clamp to 0.
    Assert.Equal(1.0, a.evaluateCumulative(Double.PositiveInfinity))
    Assert.Equal(0.3, a.evaluateHistogram(250), 12)
    Assert.Equal(0.0, a.evaluateHistogram(401), 12)
    ms = New MemoryStream
    bw = New BinaryWriter(ms)
    bw.Write(1) : bw.Write(0.4) : bw.Write(1) : bw.Write(2.0) : bw.Write(1.0)
    ms.Position = 0
    ' This one-bin stream is asserted to fail once evaluated.
    Assert.ThrowsAny(Of Exception)(Function() New ArbitraryDistribution(ms).evaluateCumulative(100))
  End Sub

  Private Shared Function Csv(text As String) As MemoryStream
    Return New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))
  End Function

  ' Measured sieve curves read from CSV; percent passing interpolates between sieves.
  <Fact>
  Public Sub SieveCurvesFromCsvInterpolateAndRoundTrip()
    Dim curves = WipFragDataCurves.FromCSVStream(Csv("year,month,day,HH,Mi,SS,x50,c10inP,c50inP,c90inP" & vbLf &
                                                     "2024,5,6,15,8,9,0.4,20,40,80" & vbLf))
    Dim c = curves.Single()
    Assert.Equal(New DateTime(2024, 5, 6, 15, 8, 9), c.RecordedDate)
    ' Linear between (0, 0) and c10 at 20 gives 0.05 at 10; between c10 (0.1) and c50 at 40 (0.5)
    ' gives 0.3 at 30. Beyond c90 at 80 the value is 1.
    Assert.Equal(0.05, c.evaluateCumulative(10), 12)
    Assert.Equal(0.3, c.evaluateCumulative(30), 12)
    Assert.Equal(1.0, c.evaluateCumulative(100), 12)
    Assert.Equal(0.0, c.evaluateCumulative(0), 12)
    ' Size 0 gives 0, but a negative size throws rather than clamping.
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() c.evaluateCumulative(-1))
    Dim copy = curves.Clone().Single()
    Assert.Equal(c, copy)
    ' Clones compare equal and share a hash code.
    Assert.Equal(c.GetHashCode(), copy.GetHashCode())
    Assert.Equal(0.3, copy.evaluateCumulative(30), 12)
  End Sub

  ' The CSV's point decimals read alike under a culture with a decimal comma.
  <Fact>
  Public Sub SieveCsvReadsPointDecimalsUnderAnyCulture()
    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
    ' A culture whose decimal separator is a comma, restored in Finally so later tests keep the
    ' thread's culture.
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    Try
      Dim c = WipFragDataCurves.FromCSVStream(Csv("x50,b,c50inP" & vbLf & "0.4,1.5,40.5" & vbLf)).Single()
      Assert.Equal({0.4, 1.5, 40.5}, {c.CharacteristicSize, c.b, c.PercentPassing.Single().SieveDiameter})
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  <Fact>
  Public Sub CsvLineShortOfTheHeaderIsRejected()
    ' An empty stream yields no curves.
    Assert.Empty(WipFragDataCurves.FromCSVStream(Csv("")))
    ' The data line has fewer fields than the header, and reading it throws.
    Assert.Throws(Of IndexOutOfRangeException)(Function() WipFragDataCurves.FromCSVStream(Csv("year,month,x50" & vbLf & "2024,5" & vbLf)))
  End Sub

  ' The reflected line's wall intercept is held in GPa like the direct line's.
  <Fact>
  Public Sub ReflectedWallInterceptIsInGigapascals()
    Dim curve = AttenuationReflectionFactory.ConstructReflectionModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(10), Anfo(102), True, 1.6).ReflectionLine.DefaultCurve
    Dim reflected = curve.Reflect()
    ' The intercept is the wall stress divided by 1000.
    Assert.Equal(reflected.getStressAt(curve.SDBoreholeWall) / 1000, reflected.BoreholeWallIntercept, 9)
  End Sub

  ' The custom-stress overload refuses a zero slope like the plain one.
  <Fact>
  Public Sub CustomStressModelRefusesAZeroSlope()
    Assert.Null(AttenuationReflectionFactory.ConstructReflectionModel(BasicPatternFactory.CreateBasicPattern(102, 3.5, 2.8), Granite(10), Anfo(102), False, 0, True, 2.0))
  End Sub

  ' A copied line with a free face but no slope yet gives intersect 0 and no distance from the face.
  <Fact>
  Public Sub LineWithoutSlopeGivesNoIntersect()
    Dim line As New AttenuationReflectionLine()
    line.DefaultCurve.FreeFaceCustom = 2
    Dim copy = line.Clone()
    ' Without a slope, the intersect stays 0 and its distance from the free face is NaN.
    copy.SetIntersect(10, AttenuationReflectionLine.PI_DTS_INTERSECT)
    Assert.Equal(0.0, copy.DTSIntersect)
    Assert.True(Double.IsNaN(copy.DTSIntersectFromFreeFace))
  End Sub

  ' A custom mid-range diameter sets the mid-range bulk energy from the velocity at that diameter.
  <Fact>
  Public Sub CustomMidRangeDiameterSetsTheMidRangeEnergy()
    Dim product = AnfoProduct()
    Dim e = LoadedExplosiveFactory.ConstructLoadedExplosive(product, 102, 50, True)
    ' The mid-range energy comes from the velocity at 50 mm, and the longer overload with the same
    ' diameter keeps that value.
    Assert.Equal(product.CalculateBulkInternalEnergy(product.GetVOD(50)), e.BulkInternalEnergyMidRange, 9)
    Assert.Equal(e.BulkInternalEnergyMidRange, LoadedExplosiveFactory.ConstructLoadedExplosive(product, 102, 50, True, 5, True).BulkInternalEnergyMidRange, 9)
  End Sub

  ' Spacing times burden covers the break circle at the given ratio; a zero static tensile strength gives NaN.
  <Fact>
  Public Sub PatternSpacingAndZeroTensileStrength()
    Dim spacing = BreakCalculations.CalculatePatternSpacing(1, 1.25)
    ' With break radius 1 and ratio 1.25, spacing × burden equals π·1².
    Assert.Equal(Math.PI, spacing * BreakCalculations.CalculatePatternBurden(spacing, 1.25), 9)
    ' Zero static tensile strength, the fifth argument, gives NaN.
    Assert.True(Double.IsNaN(BreakCalculations.CalculatePatternBreakRadius(0.5, 102, 3, 15, 0, 1, 1, 1, 1, 1)))
  End Sub

End Class
