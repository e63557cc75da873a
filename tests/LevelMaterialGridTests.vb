' The nearest level, a member's material, and grid lines from GSA grid data.
Public Class LevelMaterialGridTests

  <Fact>
  Public Sub NearestLevelAtOrBelow()
    Dim m As New ModelHelper(0, 10, 20)
    ' ModelHelper(0, 10, 20) gives levels at 0, 10 and 20; an exact elevation such as 10 counts as
    ' at or below, so it returns that level itself.
    Assert.Same(m.Level(10), RevitUtil.GetNearestLevel(10, m.Doc, m.Levels))
    Assert.Same(m.Level(10), RevitUtil.GetNearestLevel(15, m.Doc, m.Levels))
    ' Below every level, -5 gets the lowest level, 0; above every level, 25 gets the highest, 20.
    Assert.Same(m.Level(0), RevitUtil.GetNearestLevel(-5, m.Doc, m.Levels))
    Assert.Same(m.Level(20), RevitUtil.GetNearestLevel(25, m.Doc, m.Levels))
  End Sub

  <Fact>
  Public Sub MaterialIdOfSetOrCategoryMaterial()
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Dim column As FamilyInstance = m.Column(New XYZ(0, 0, 0), New XYZ(0, 0, 10))
    ' With no structural material on the instance and none on its category, the result is an empty
    ' string.
    Assert.Equal("", RevitUtil.MaterialId(beam, m.UiApp))
    Dim steel As Material = DirectCast(m.Doc.Element(Material.Create(m.Doc, "Steel")), Material)
    Dim concrete As Material = DirectCast(m.Doc.Element(Material.Create(m.Doc, "Concrete")), Material)
    beam.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM).Set(steel.Id)
    column.Category.Material = concrete
    ' The beam's own material parameter wins; the column has none set, so its category's material
    ' is returned.
    Assert.Equal(steel.UniqueId, RevitUtil.MaterialId(beam, m.UiApp))
    Assert.Equal(concrete.UniqueId, RevitUtil.MaterialId(column, m.UiApp))
    ' An id that names a level rather than a material gives an empty string, not the level's
    ' UniqueId.
    beam.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM).Set(m.Level(0).Id)
    Assert.Equal("", RevitUtil.MaterialId(beam, m.UiApp))
  End Sub

  <Fact>
  Public Sub GridLinesAreScaledFromMetres()
    Dim m As New ModelHelper(0)
    Dim gsa As New GsaComUtil()
    ' Every expected coordinate is its metre value times this length factor.
    Dim f As Double = gsa.m_cfLength
    ' Start (2, 1), length 10, angle π/2 runs along +Y, so the ends are (2f, f) and (2f, 11f).
    Dim line As Grid = RevitUtil.CreateGridLine_Line(2, 1, 10, Math.PI / 2, m.UiApp, gsa)
    ModelHelper.AssertXYZ(New XYZ(2 * f, f, 0), line.Curve.EndPoint(0))
    ModelHelper.AssertXYZ(New XYZ(2 * f, 11 * f, 0), line.Curve.EndPoint(1))
    ' A zero length gives Nothing instead of a grid.
    Assert.Null(RevitUtil.CreateGridLine_Line(2, 1, 0, 0, m.UiApp, gsa))
    ' Centre (1, 0), angles 0 to π, radius 5: the start is (1+5, 0) = 6f, the end (1-5, 0) = -4f.
    Dim arcGrid As Grid = RevitUtil.CreateGridLine_Arc(1, 0, 0, Math.PI, 5, m.UiApp, gsa)
    Dim arc As Arc = DirectCast(arcGrid.Curve, Arc)
    ModelHelper.AssertXYZ(New XYZ(6 * f, 0, 0), arc.EndPoint(0))
    ModelHelper.AssertXYZ(New XYZ(-4 * f, 0, 0), arc.EndPoint(1))
    ModelHelper.AssertXYZ(New XYZ(f, 0, 0), arc.Center)
    ' Through the mean angle: the arc runs over +Y.
    ModelHelper.AssertXYZ(New XYZ(f, 5 * f, 0), arc.Tessellate()(8))
    ' Equal start and end angles, both 0, give Nothing.
    Assert.Null(RevitUtil.CreateGridLine_Arc(0, 0, 0, 0, 5, m.UiApp, gsa))
  End Sub
End Class
