Imports System.IO
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Drifting

<Collection("Licensed")>
Public Class DriftTests

  ''' <summary>
  ''' Builds a fresh 5 wide, 4 high shape with Radius1 of 1.5 on each call, so no test shares or
  ''' alters another test's template or shape.
  ''' </summary>
  Private Shared Function ArchedTemplate() As DriftShapeTemplate
    Dim shape As New DriftShape() With {.Height = 4, .Width = 5, .Radius1 = 1.5}
    Return New DriftShapeTemplate() With {.Name = "5x4 arched", .Description = "corner arcs", .Shape = shape}
  End Function

  ''' <summary>
  ''' Makes a hole of diameter 0.045 that runs straight along z from (x, y, 0) to (x, y, 3.5), which
  ''' matches the 3.5 round length used elsewhere.
  ''' </summary>
  Private Shared Function NewHole(x As Double, y As Double) As DriftHole
    Return New DriftHole() With {.Diameter = 0.045F, .Polyline = New Polyline(New List(Of Point3) From {New Point3(x, y, 0), New Point3(x, y, 3.5)})}
  End Function

  <Fact>
  Public Sub ScenarioBuiltFromATemplateSavesToAStreamAndReadsBack()
    Dim scenario As New DriftScenario() With {.ID = "Level 420"}
    Dim drift As New Drift() With {.Name = "Access"}
    scenario.Drifts.Add(drift)
    ' The round gets its own clone of the template geometry rather than the template's object.
    Dim round As New DriftRound() With {.Name = "R1", .Location = New Point3(10, 20, 0), .Length = 3.5F, .DriftShape = ArchedTemplate().Geometry.Clone()}
    drift.DriftRounds.Add(round)
    Dim hole = NewHole(0, 0)
    round.Holes.Add(hole)
    Dim charge As New DriftCharge()
    hole.Charges.Add(charge)
    ' Collar is set after the charge is attached to its hole, and the assert below shows the value
    ' is kept.
    charge.Collar = 0.5

    ' Each Add into a child collection sets the child's parent link, all the way down from
    ' scenario to charge.
    Assert.Same(scenario, drift.Scenario)
    Assert.Same(drift, round.Drift)
    Assert.Same(round, hole.DriftRound)
    Assert.Same(hole, charge.Hole)
    Assert.Equal(0.5, charge.Collar)

    Dim stream As New MemoryStream()
    scenario.Write(stream, iRing.Aegis.Base.Version.Current)
    ' The stream must be rewound before reading, or the loader would start at the end with nothing
    ' to read.
    stream.Position = 0
    Dim loaded As New DriftScenario(stream)
    ' The loader consumes exactly the bytes that were written, with none left over.
    Assert.Equal(stream.Length, stream.Position)
    Assert.Equal("Level 420", loaded.ID)
    Assert.Same(loaded, loaded.Drifts.Single().Scenario)
    Assert.Equal("Access", loaded.Drifts.Single().Name)
  End Sub

  <Fact>
  Public Sub ClonesOfTemplatesAndRoundsKeepTheShape()
    Dim template = ArchedTemplate()
    Dim copy = template.Clone()
    Assert.Equal("corner arcs", copy.Description)
    Assert.Equal(template.Shape, copy.Shape)

    ' The round shares the template's Shape object, while the clone must still compare equal by
    ' value.
    Dim round As New DriftRound() With {.Name = "R2", .Location = New Point3(1, 2, 3), .Length = 4.0F, .DriftShape = template.Shape}
    Dim roundCopy = round.Clone()
    Assert.Equal(4.0F, roundCopy.Length)
    Assert.Equal(round.Location, roundCopy.Location)
    Assert.Equal(template.Shape, roundCopy.DriftShape)
  End Sub

  <Fact>
  Public Sub HoleValidityRejectsOverlapsAndHolesOutsideTheDrift()
    Dim round As New DriftRound() With {.DriftShape = ArchedTemplate().Shape}
    Dim first = NewHole(0, 0)
    round.Holes.Add(first)
    Assert.Null(round.isHoleValid(first))

    ' The centres are 0.02 apart, which is less than the 0.045 diameter (0.0225 + 0.0225), so the
    ' two holes overlap.
    Dim overlapping = NewHole(0.02, 0)
    round.Holes.Add(overlapping)
    Assert.Equal("Hole intersects another hole.", round.isHoleValid(overlapping).MessageString)

    ' This hole is never added to the round, which shows the boundary check also works on a hole
    ' outside Holes.
    Dim outside = NewHole(3, 0)
    Assert.Equal("Hole is outside of drift boundary.", round.isHoleValid(outside).MessageString)
  End Sub

  <Fact>
  Public Sub DriftRoundsAndHolesSaveLoadAndClone()
    Dim scenario As New DriftScenario() With {.ID = "L1"}
    ' Builds drift A1 with rounds A1 and A2, and drift B1 with round B1, since names(0) names each
    ' drift.
    For Each names In {New String() {"A1", "A2"}, New String() {"B1"}}
      Dim drift As New Drift() With {.Name = names(0)}
      scenario.Drifts.Add(drift)
      For Each name In names
        drift.DriftRounds.Add(New DriftRound() With {.Name = name, .Location = New Point3(1, 2, 3), .Length = 3.5F, .DriftShape = ArchedTemplate().Shape})
      Next
    Next
    ' Only round A2 gets holes, so both empty and filled hole lists go through the save and load.
    Dim holes = scenario.Drifts(0).DriftRounds(1).Holes
    For i = 0 To 2
      ' The holes sit at x = 0, 0.5 and 1.0 with y = 0.25, far enough apart to avoid overlapping.
      Dim hole = NewHole(i * 0.5, 0.25)
      hole.Name = "H" & i
      holes.Add(hole)
    Next

    Dim stream As New MemoryStream()
    scenario.Write(stream, iRing.Aegis.Base.Version.Current)
    stream.Position = 0
    Dim loaded As New DriftScenario(stream)
    Assert.Equal(stream.Length, stream.Position)
    For d = 0 To 1
      Dim was = scenario.Drifts(d), now = loaded.Drifts(d)
      Assert.Equal(was.Name, now.Name)
      Assert.Equal(was.DriftRounds.Count, now.DriftRounds.Count)
      For r = 0 To was.DriftRounds.Count - 1
        Dim a = was.DriftRounds(r), b = now.DriftRounds(r)
        ' Loading rebuilds the parent links, so each loaded round points at the loaded drift and
        ' not the original.
        Assert.Same(now, b.Drift)
        Assert.Equal(a.Name, b.Name)
        Assert.Equal(a.Location, b.Location)
        Assert.Equal(a.Direction, b.Direction)
        Assert.Equal(a.Length, b.Length)
        Assert.Equal(a.DriftShape, b.DriftShape)
        Assert.Equal(a.Holes.Count, b.Holes.Count)
        For h = 0 To a.Holes.Count - 1
          Assert.Same(b, b.Holes(h).DriftRound)
          Assert.Equal(a.Holes(h).Name, b.Holes(h).Name)
          Assert.Equal(a.Holes(h).Diameter, b.Holes(h).Diameter)
          Assert.True(Polyline.Equals(a.Holes(h).Polyline, b.Holes(h).Polyline))
        Next
      Next
    Next
    ' Cloning a drift copies its rounds and their holes deeply, keeping all three holes in the
    ' second round.
    Assert.Equal(3, scenario.Drifts(0).Clone().DriftRounds(1).Holes.Count)
  End Sub

  <Fact>
  Public Sub SingleArcWidthIsCappedAtTwiceRadius1()
    ' Radius2 is set to NaN and Radius1 before Width, so the single-arc cap of 2 × 2.5 = 5 applies
    ' when Width is assigned.
    Dim shape As New DriftShape() With {.Radius2 = Double.NaN, .Radius1 = 2.5, .Width = 4.5}
    Assert.Equal(4.5, shape.Width)
    ' 6 exceeds the 5 cap, so Width reads back as 5.
    shape.Width = 6
    Assert.Equal(5.0, shape.Width)
  End Sub

  <Fact>
  Public Sub InteractionObjectForwardsActiveRoundAndHoleChangesAndDropsARemovedDrift()
    Dim scenario As New DriftScenario()
    Dim drift As New Drift()
    scenario.Drifts.Add(drift)
    Dim round As New DriftRound()
    drift.DriftRounds.Add(round)
    Dim hole = NewHole(0, 0)
    round.Holes.Add(hole)
    ' Only ActiveHole is set, yet the hole's round is tracked too, because its Name change is
    ' forwarded below.
    Dim io As New DriftInteractionObject() With {.ActiveHole = hole}
    Dim seen As New List(Of String)
    AddHandler io.ActiveDriftRoundChanged, Sub(s, e) seen.Add("round selected")
    AddHandler io.ActiveDriftRoundPropertyChanged, Sub(s, e) seen.Add("round " & e.PropertyName)
    AddHandler io.ActiveHolePropertyChanged, Sub(s, e) seen.Add("hole " & e.PropertyName)

    round.Name = "R"
    hole.Name = "H"
    Assert.DoesNotContain("round selected", seen)
    Assert.Contains("round Name", seen)
    Assert.Contains("hole Name", seen)
    ' Removing the active drift from the scenario clears ActiveDrift.
    scenario.Drifts.Remove(drift)
    Assert.Null(io.ActiveDrift)
  End Sub

  ' A round or drift chosen in place of the active one stays chosen, though it clears the child.
  <Fact>
  Public Sub ChoosingAnotherRoundOrDriftKeepsTheChoice()
    Dim scenario As New DriftScenario()
    Dim first As New Drift(), second As New Drift()
    scenario.Drifts.Add(first)
    scenario.Drifts.Add(second)
    Dim r1 As New DriftRound(), r2 As New DriftRound()
    first.DriftRounds.Add(r1)
    first.DriftRounds.Add(r2)
    Dim hole = NewHole(0, 0)
    r1.Holes.Add(hole)
    Dim io As New DriftInteractionObject() With {.ActiveHole = hole}
    ' r2 shares a drift with the hole's round, but the hole still belongs to r1, so ActiveHole is
    ' cleared.
    io.ActiveDriftRound = r2
    Assert.Same(r2, io.ActiveDriftRound)
    Assert.Null(io.ActiveHole)
    ' The new drift has no rounds, so ActiveDriftRound becomes Nothing.
    io.ActiveDrift = second
    Assert.Same(second, io.ActiveDrift)
    Assert.Null(io.ActiveDriftRound)
  End Sub

End Class
