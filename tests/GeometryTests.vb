' A member's geometry, and the geometry tests.
Public Class GeometryTests

  <Fact>
  Public Sub StraightBeamCoordinatesWithOffsets()
    Dim m As New ModelHelper(0, 10)
    ' The last two points are the start and end offsets; with bNoOffset False, GetPhysicalCoor
    ' hands them back in o1 and o2.
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10), New XYZ(0, 0, 1), New XYZ(0, 0, 2))
    Dim o1 As XYZ = Nothing, o2 As XYZ = Nothing
    Dim lines As IList(Of IList(Of XYZ)) = Nothing, arcs As IList(Of IList(Of XYZ)) = Nothing, others As IList(Of IList(Of XYZ)) = Nothing
    RevitUtil.GetPhysicalCoor(beam, False, o1, o2, lines, arcs, others, False)
    ' A straight beam gives a single point list in lines, and that list ends at the beam's end
    ' point.
    Assert.Equal(1, lines.Count)
    Assert.Empty(arcs)
    ModelHelper.AssertXYZ(New XYZ(20, 0, 10), lines(0)(1))
    ModelHelper.AssertXYZ(New XYZ(0, 0, 1), o1)
    ModelHelper.AssertXYZ(New XYZ(0, 0, 2), o2)
    Assert.True(RevitUtil.CheckMinPoint(lines, arcs, others))
    ' CheckMinPoint on one list accepts two points, but with True it asks for more: the two-point
    ' line fails here, while the three arc points pass later.
    Assert.True(RevitUtil.CheckMinPoint(lines(0)))
    Assert.False(RevitUtil.CheckMinPoint(lines(0), True))

    ' With bNoOffset the caller's offsets stand.
    o1 = New XYZ(5, 5, 5)
    RevitUtil.GetPhysicalCoor(beam, True, o1, o2, lines, arcs, others, False)
    ModelHelper.AssertXYZ(New XYZ(5, 5, 5), o1)

    Dim points As IList(Of XYZ) = Nothing
    RevitUtil.PointsArray(beam, New Options(), points)
    ModelHelper.AssertXYZ(New XYZ(0, 0, 10), points(0))
    Dim bIsCurve As Boolean = True
    ' GetBeamCoor gives the two end points, clears bIsCurve and sets o1 to zero, replacing the
    ' (5,5,5) left by the call above.
    points = RevitUtil.GetBeamCoor(beam, o1, o2, bIsCurve)
    Assert.Equal(2, points.Count)
    ModelHelper.AssertXYZ(New XYZ(0, 0, 0), o1)
    Assert.False(bIsCurve)

    ' A member with no analytical model gives empty lists.
    Dim other As FamilyInstance = m.Doc.Create.NewFamilyInstance(New XYZ(0, 0, 0), beam.Symbol, m.Level(0), StructuralType.NonStructural)
    RevitUtil.GetPhysicalCoor(other, True, o1, o2, lines, arcs, others, False)
    Assert.Empty(lines)
    Assert.Empty(arcs)
  End Sub

  <Fact>
  Public Sub ArcBeamPointsReachTheEnd()
    Dim m As New ModelHelper(0, 10)
    ' The arc runs from (10,0,10) through (0,10,10) to (-10,0,10), a half circle of radius 10
    ' about (0,0,10), which is the point the test finds last in the arc list.
    Dim beam As FamilyInstance = m.Beam(New XYZ(10, 0, 10), New XYZ(-10, 0, 10), pMid:=New XYZ(0, 10, 10))
    Dim o1 As New XYZ(0, 0, 0), o2 As New XYZ(0, 0, 0)
    Dim lines As IList(Of IList(Of XYZ)) = Nothing, arcs As IList(Of IList(Of XYZ)) = Nothing, others As IList(Of IList(Of XYZ)) = Nothing
    RevitUtil.GetPhysicalCoor(beam, True, o1, o2, lines, arcs, others, False)
    Assert.Empty(lines)
    ModelHelper.AssertXYZ(New XYZ(0, 0, 10), arcs(0).Last())
    Assert.True(RevitUtil.CheckMinPoint(lines, arcs, others))
    ' GetArcPoint brings the list down to the start, middle and end points, in that order.
    Dim three As IList(Of XYZ) = RevitUtil.GetArcPoint(arcs(0))
    Assert.True(RevitUtil.CheckMinPoint(three, True))
    ModelHelper.AssertXYZ(New XYZ(10, 0, 10), three(0))
    ModelHelper.AssertXYZ(New XYZ(0, 10, 10), three(1))
    ModelHelper.AssertXYZ(New XYZ(-10, 0, 10), three(2))
  End Sub

  <Fact>
  Public Sub PointStringAndProjectBasePoint()
    Dim m As New ModelHelper(0)
    ' PointString turns feet into metres and drops trailing zeros: 3.280839 ft is 1 m and 6.561678
    ' ft is 2 m, giving "1, 0, 2".
    Assert.Equal("1, 0, 2", RevitUtil.PointString(New XYZ(3.280839, 0, 6.561678)))
    Assert.Equal("0.5, -3, 0", RevitUtil.PointString(New XYZ(1.6404195, -9.842517, 0)))
    Dim basePoint As Element = New FilteredElementCollector(m.Doc).WherePasses(New ElementCategoryFilter(BuiltInCategory.OST_ProjectBasePoint)).ToElements().Single()
    basePoint.Parameter(BuiltInParameter.BASEPOINT_EASTWEST_PARAM).Set(4.0)
    basePoint.Parameter(BuiltInParameter.BASEPOINT_ELEVATION_PARAM).Set(-2.0)
    ' GetProjectBasePoint reads E/W, N/S and elevation as X, Y and Z with no change of units, so 4
    ' and -2 come back as they were set.
    Dim pts As IList(Of XYZ) = RevitUtil.GetProjectBasePoint(m.UiApp)
    Assert.Equal(1, pts.Count)
    ModelHelper.AssertXYZ(New XYZ(4, 0, -2), pts(0))
  End Sub

  <Fact>
  Public Sub CheckMinPointOverLists()
    Dim two As IList(Of XYZ) = New List(Of XYZ) From {New XYZ(0, 0, 0), New XYZ(1, 0, 0)}
    Dim one As IList(Of XYZ) = New List(Of XYZ) From {New XYZ(0, 0, 0)}
    Dim none As IList(Of IList(Of XYZ)) = New List(Of IList(Of XYZ))
    ' A one-point list fails in lines but passes in others, so the minimum is held only for lines
    ' and arcs; with every list empty the result is False.
    Assert.False(RevitUtil.CheckMinPoint(New List(Of IList(Of XYZ)) From {one}, New List(Of IList(Of XYZ)) From {two}, none))
    Assert.True(RevitUtil.CheckMinPoint(none, none, New List(Of IList(Of XYZ)) From {one, two}))
    Assert.False(RevitUtil.CheckMinPoint(none, none, none))
  End Sub

  <Fact>
  Public Sub VerticalInclinedAndCompare()
    Dim a As New XYZ(1, 1, 0)
    ' A plan shift of 0.009 by 0.005 is within the default tolerance and 0.02 is not; a tolerance
    ' of 0.05 accepts 0.02 but not 0.1.
    Assert.True(RevitUtil.IsVertical(a, New XYZ(1.009, 0.995, 12)))
    Assert.False(RevitUtil.IsVertical(a, New XYZ(1.02, 1, 12)))
    Assert.True(RevitUtil.IsVertical(a, New XYZ(1.02, 1, 12), 0.05))
    Assert.False(RevitUtil.IsVertical(a, New XYZ(1, 1.1, 12), 0.05))
    ' IsIncline holds only when the line both rises and moves in plan, so a flat line and a
    ' vertical one both fail.
    Assert.True(RevitUtil.IsIncline(a, New XYZ(4, 5, 6), 0.0001))
    Assert.False(RevitUtil.IsIncline(a, New XYZ(5, 4, 0), 0.0001))
    Assert.False(RevitUtil.IsIncline(a, New XYZ(1, 1, 12), 0.0001))
    ' CompareXYZ needs the gap to be below the tolerance: a gap of 0.5 against a tolerance of 0.5
    ' fails.
    Assert.True(RevitUtil.CompareXYZ(a, New XYZ(1, 1, 0.0005), 0.001))
    Assert.False(RevitUtil.CompareXYZ(a, New XYZ(1, 1, 0.002), 0.001))
    Assert.False(RevitUtil.CompareXYZ(a, New XYZ(1, 1, 0.5), 0.5))
  End Sub

  <Fact>
  Public Sub VectorRThetaInEachQuadrant()
    Dim o As New XYZ(1, 1, 0)
    Dim angle As Double
    ' From (1,1) to (4,5) the plan run is 3 by 4, so r is 5 and the Z of 9 is ignored; the angle
    ' is measured from +X and runs from 0 to 2PI through the quadrants below.
    Assert.Equal(5, RevitUtil.VectorRTheta(o, New XYZ(4, 5, 9), angle))
    Assert.Equal(Math.Atan2(4, 3), angle, 9)
    Assert.Equal(5, RevitUtil.VectorRTheta(o, New XYZ(-2, 5, 0), angle))
    Assert.Equal(Math.PI - Math.Atan2(4, 3), angle, 9)
    RevitUtil.VectorRTheta(o, New XYZ(-2, -3, 0), angle)
    Assert.Equal(Math.PI + Math.Atan2(4, 3), angle, 9)
    RevitUtil.VectorRTheta(o, New XYZ(4, -3, 0), angle)
    Assert.Equal(2 * Math.PI - Math.Atan2(4, 3), angle, 9)
    ' Along -X the angle is PI, and the length keeps its decimals.
    Assert.Equal(2.5, RevitUtil.VectorRTheta(o, New XYZ(-1.5, 1, 0), angle))
    Assert.Equal(Math.PI, angle, 9)
    ' A run of 1 by 1 gives the square root of 2, rounded to six decimals.
    Assert.Equal(1.414214, RevitUtil.VectorRTheta(o, New XYZ(2, 2, 0), angle))
  End Sub

  <Fact>
  Public Sub ElevationComparerAndCategories()
    Dim comparer As IComparer(Of Double) = RevitUtil.ElevationComparer()
    ' Elevations 0.003 apart compare as equal and 0.004 apart do not; past that, the order is that
    ' of the numbers.
    Assert.Equal(0, comparer.Compare(10, 10.003))
    Assert.Equal(-1, comparer.Compare(10, 10.004))
    Assert.Equal(1, comparer.Compare(10.004, 10))
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    ' AreCategorySame matches the beam's category to the framing built-in category and not to the
    ' column one.
    Assert.True(RevitUtil.AreCategorySame(BuiltInCategory.OST_StructuralFraming, m.UiApp, beam.Category))
    Assert.False(RevitUtil.AreCategorySame(BuiltInCategory.OST_StructuralColumns, m.UiApp, beam.Category))
  End Sub
End Class
