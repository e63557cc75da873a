' Orientation, analytical offsets, end releases, and creating members.
Public Class MemberTests

  Private Shared Function Ends(e As FamilyInstance) As XYZ()
    ' The ends come from the analytical curve, not the element's location.
    Dim curve As Curve = e.GetAnalyticalModel().GetCurve()
    Return {curve.EndPoint(0), curve.EndPoint(1)}
  End Function

  <Fact>
  Public Sub BeamBetweenTwoLevels()
    Dim m As New ModelHelper(0, 10, 20)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 12), New XYZ(20, 0, 23))
    Assert.Equal(StructuralType.Beam, beam.StructuralType)
    ' From z 12 to 23 between levels 0, 10 and 20, the reference level is 10, the one under the
    ' start.
    Assert.Equal(m.Level(10).Id, beam.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM).AsElementId())
    ' End elevations are 12 - 10 = 2 and 23 - 20 = 3, each end measured from the level at or below
    ' it.
    Assert.Equal(2, beam.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION).AsDouble(), 9)
    Assert.Equal(3, beam.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION).AsDouble(), 9)
    ' The analytical end still sits at the true point (20, 0, 23).
    ModelHelper.AssertXYZ(New XYZ(20, 0, 23), Ends(beam)(1))
    ' Start, end and middle all lie 10 from (10, 0, 10) in plan, so the arc through them has that
    ' centre.
    Dim arcBeam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(10, 10, 10), pMid:=New XYZ(10 - 10 / Math.Sqrt(2), 10 / Math.Sqrt(2), 10))
    Dim arc As Arc = DirectCast(DirectCast(arcBeam.Location, LocationCurve).Curve, Arc)
    ModelHelper.AssertXYZ(New XYZ(10, 0, 10), arc.Center)
    ' Framing made as a column takes the level at its top end as its top level.
    Dim brace As FamilyInstance = RevitUtil.CreateFamilyInstance_Framing(m.UiApp, beam.Symbol, StructuralType.Column, m.Levels, New XYZ(0, 0, 2), New XYZ(5, 0, 12), 0, True, Nothing, Nothing)
    Assert.Equal(m.Level(10).Id, brace.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId())
  End Sub

  <Fact>
  Public Sub VerticalColumnPlacedByItsPoint()
    Dim m As New ModelHelper(0, 10, 20)
    ' A vertical column from z 2 to 18, rotated 30 degrees.
    Dim column As FamilyInstance = m.Column(New XYZ(5, 5, 2), New XYZ(5, 5, 18), 30)
    Assert.False(column.IsSlantedColumn)
    Assert.True(RevitUtil.VerticalColumn(column))
    ' The location point drops to the base level's elevation, 0, while the analytical ends stay at
    ' 2 and 18.
    ModelHelper.AssertXYZ(New XYZ(5, 5, 0), DirectCast(column.Location, LocationPoint).Point)
    Assert.Equal(m.Level(0).Id, column.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM).AsElementId())
    Assert.Equal(m.Level(10).Id, column.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId())
    ' The top offset is 18 - 10 = 8 above the top level, the level at or below the top end.
    Assert.Equal(8, column.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM).AsDouble(), 9)
    ModelHelper.AssertXYZ(New XYZ(5, 5, 2), Ends(column)(0))
    ModelHelper.AssertXYZ(New XYZ(5, 5, 18), Ends(column)(1))
    ' The stored rotation is beta plus 90 degrees in radians, 120° for 30, and OrientationAngle
    ' reads back the 30.
    Assert.Equal(120 * Math.PI / 180, DirectCast(column.Location, LocationPoint).Rotation, 9)
    Assert.Equal(30, RevitUtil.OrientationAngle(column), 9)

    ' The overload that is told the column is vertical, with offsets.
    Dim symbol As FamilySymbol = column.Symbol
    ' Told the column is vertical, ends that differ by 0.5 in X still give a non-slanted column
    ' whose top end is (0, 0, 20).
    Dim other As FamilyInstance = RevitUtil.CreateFamilyInstance_Column(True, m.UiApp, symbol, m.Levels, New XYZ(0, 0, 10), New XYZ(0.5, 0, 20), 0, False, New XYZ(0, 0, 1), New XYZ(0, 0, 2))
    Assert.False(other.IsSlantedColumn)
    ModelHelper.AssertXYZ(New XYZ(0, 0, 20), Ends(other)(1))
    Assert.True(RevitUtil.CompareOffSet(other, New XYZ(0, 0, 1), New XYZ(0, 0, 2)))
  End Sub

  <Fact>
  Public Sub SlantedColumnPlacedByItsCurve()
    Dim m As New ModelHelper(0, 10)
    ' From z 1 to 12 over levels 0 and 10 the column is slanted and placed by its curve.
    Dim column As FamilyInstance = m.Column(New XYZ(0, 0, 1), New XYZ(5, 0, 12), 25)
    Assert.True(column.IsSlantedColumn)
    Assert.False(RevitUtil.VerticalColumn(column))
    Assert.Equal(2, column.Parameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM).AsInteger())
    ' Base offset 1 - 0 = 1 and top offset 12 - 10 = 2.
    Assert.Equal(1, column.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM).AsDouble(), 9)
    Assert.Equal(2, column.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM).AsDouble(), 9)
    ModelHelper.AssertXYZ(New XYZ(5, 0, 12), Ends(column)(1))
    Assert.Equal(25, RevitUtil.OrientationAngle(column), 9)
    ' Told it is not vertical, the column is slanted.
    Dim told As FamilyInstance = RevitUtil.CreateFamilyInstance_Column(False, m.UiApp, column.Symbol, m.Levels, New XYZ(0, 0, 0), New XYZ(0, 3, 10), 0, True, Nothing, Nothing)
    Assert.True(told.IsSlantedColumn)
  End Sub

  <Fact>
  Public Sub OrientationIsSetAndReadBackInDegrees()
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Dim column As FamilyInstance = m.Column(New XYZ(3, 4, 0), New XYZ(3, 4, 10))
    Dim slanted As FamilyInstance = m.Column(New XYZ(0, 0, 0), New XYZ(4, 0, 10))
    ' A column made with the default beta reads back 0.
    Assert.Equal(0, RevitUtil.OrientationAngle(column), 9)
    Assert.True(RevitUtil.UpdateImpotrOrientation(m.UiApp, beam, 30))
    Assert.Equal(30, RevitUtil.OrientationAngle(beam), 9)
    ' Writing the same angle again returns False.
    Assert.False(RevitUtil.UpdateImpotrOrientation(m.UiApp, beam, 30))
    ' The angle written is the new one, not the new one added to the old.
    Assert.True(RevitUtil.UpdateImpotrOrientation(m.UiApp, beam, 50))
    Assert.Equal(50, RevitUtil.OrientationAngle(beam), 9)
    ' beta is ByRef and comes back as 45 + 90 = 135, the rotation written for a vertical column;
    ' the column turns about its own point, which stays at (3, 4, 0).
    Dim beta As Double = 45
    Assert.True(RevitUtil.UpdateImpotrOrientation(m.UiApp, column, beta))
    Assert.Equal(135, beta)
    Assert.Equal(45, RevitUtil.OrientationAngle(column), 9)
    ModelHelper.AssertXYZ(New XYZ(3, 4, 0), DirectCast(column.Location, LocationPoint).Point)
    ' A value only 0.1 above the stored 135 gives False.
    Assert.False(RevitUtil.UpdateVerticalColumnOrientation(column, 135.1, m.UiApp))
    Assert.True(RevitUtil.UpdateImpotrOrientation(m.UiApp, slanted, 60))
    Assert.Equal(60, RevitUtil.OrientationAngle(slanted), 9)
    ' A missing instance returns False.
    Assert.False(RevitUtil.UpdateImpotrOrientation(m.UiApp, Nothing, 60))

    Dim locked As Parameter = beam.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
    ' A read-only parameter makes UpdateOrientation return False and leaves the 50 degrees in
    ' place.
    locked.IsReadOnly = True
    Assert.False(RevitUtil.UpdateOrientation(locked, 90))
    Assert.Equal(50, RevitUtil.OrientationAngle(beam), 9)
  End Sub

  <Fact>
  Public Sub OffsetsAreRewrittenOnlyWhenTheyDiffer()
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10), New XYZ(0, 0, 1), New XYZ(0, 0, -1))
    Assert.True(RevitUtil.CompareOffSet(beam, New XYZ(0, 0, 1), New XYZ(0, 0, -1)))
    ' 1.0005 against 1 still counts as equal, so the tolerance is larger than 0.0005.
    Assert.True(RevitUtil.CompareOffSet(beam, New XYZ(0, 0, 1.0005), New XYZ(0, 0, -1)))
    Assert.False(RevitUtil.CompareOffSet(beam, New XYZ(0, 0, 1), New XYZ(0, 0, 0)))
    ' When CompareOffSet would find the offsets equal, UpdateImpotrOffSet writes nothing and
    ' returns False.
    Assert.False(RevitUtil.UpdateImpotrOffSet(beam, New XYZ(0, 0, 1.0005), New XYZ(0, 0, -1)))
    ' A different end offset is written, and the end offset read back is the new one.
    Assert.True(RevitUtil.UpdateImpotrOffSet(beam, New XYZ(0, 0, 1), New XYZ(0, 1, 0)))
    ModelHelper.AssertXYZ(New XYZ(0, 1, 0), beam.GetAnalyticalModel().GetOffset(AnalyticalElementSelector.EndOrTop))
    ' A missing instance gives False from both calls.
    Assert.False(RevitUtil.CompareOffSet(Nothing, New XYZ(0, 0, 1), New XYZ(0, 1, 0)))
    Assert.False(RevitUtil.UpdateImpotrOffSet(Nothing, New XYZ(0, 0, 1), New XYZ(0, 1, 0)))
  End Sub

  <Fact>
  Public Sub EndReleasesFromThreeLetterStrings()
    ' 'P' and 'R' give 1 and 'F' gives 0; lower-case 'r' also gives 0, so the match is
    ' case-sensitive.
    Assert.Equal(1, RevitUtil.ReleaseValue("P"c))
    Assert.Equal(1, RevitUtil.ReleaseValue("R"c))
    Assert.Equal(0, RevitUtil.ReleaseValue("F"c))
    Assert.Equal(0, RevitUtil.ReleaseValue("r"c))
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Dim model As AnalyticalModel = beam.GetAnalyticalModel()
    ' A four-letter start string leaves the start release type at 0.
    RevitUtil.ImportRelease(beam, "RFFF", "FRP")
    Assert.Equal(0, model.Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_I).AsInteger())
    ' With three letters each, the first letter goes to the Z rotation, the second to Y and the
    ' third to X: "RFF" gives 1, 0, 0 and "FRP" gives 0, 1, 1.
    RevitUtil.ImportRelease(beam, "RFF", "FRP")
    Dim values = {BuiltInParameter.RELEASE_ROTATION_Z_START, BuiltInParameter.RELEASE_ROTATION_Y_START, BuiltInParameter.RELEASE_ROTATION_X_START,
                  BuiltInParameter.RELEASE_ROTATION_Z_END, BuiltInParameter.RELEASE_ROTATION_Y_END, BuiltInParameter.RELEASE_ROTATION_X_END}.Select(Function(p) model.Parameter(p).AsInteger())
    Assert.Equal({1, 0, 0, 0, 1, 1}, values.ToArray())
    ' Both ends then take release type 3.
    Assert.Equal(3, model.Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_I).AsInteger())
    Assert.Equal(3, model.Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_J).AsInteger())
  End Sub
End Class
