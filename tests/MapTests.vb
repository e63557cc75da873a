Imports G = Pellenex.Gsa.GsRevit.RevitUtil.GSAParameter

' A model's members, grids and levels mapped by GSA id.
Public Class MapTests

  <Fact>
  Public Sub MembersGridsAndLevelsAreMappedById()
    ' The shared parameter file is removed before and again right after CreateSharedParameter, so
    ' each run begins without one.
    RevitUtil.fnDeleteSharedParameterFile()
    Dim m As New ModelHelper(0, 10)
    Dim explicitBeam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 10, 10), New XYZ(20, 10, 10))
    Dim column As FamilyInstance = m.Column(New XYZ(0, 0, 0), New XYZ(0, 0, 10))
    ' A third beam gets no GSA id and must not show up in the map.
    m.Beam(New XYZ(0, 20, 10), New XYZ(20, 20, 10))
    Dim grid1 As Grid = m.Doc.Create.NewGrid(m.UiApp.Application.Create.NewLineBound(New XYZ(0, 0, 0), New XYZ(0, 30, 0)))
    Dim grid2 As Grid = m.Doc.Create.NewGrid(m.UiApp.Application.Create.NewLineBound(New XYZ(10, 0, 0), New XYZ(10, 30, 0)))
    RevitUtil.CreateSharedParameter(m.UiApp, False)
    RevitUtil.fnDeleteSharedParameterFile()
    RevitUtil.SetGSAIDToMemberAndElement(explicitBeam, "12")
    ' Both members passed to SetExplicit, given 7 or 0 alike, end up keyed by their negated GSA
    ' id: 12 becomes -12 and 6 becomes -6.
    RevitUtil.SetExplicit(explicitBeam, 7)
    RevitUtil.SetGSAIDToMemberAndElement(beam, "5")
    RevitUtil.SetGSAIDToMemberAndElement(column, "6")
    RevitUtil.SetExplicit(column, 0)

    Dim map As SortedList(Of Integer, FamilyInstance) = RevitUtil.GetFamilyInstanceMap(m.Members())
    ' Keys sort ascending, so the two explicit members come first and the plain beam keeps its
    ' positive id 5.
    Assert.Equal({-12, -6, 5}, map.Keys.ToArray())
    Assert.Same(explicitBeam, map(-12))
    Assert.Same(column, map(-6))
    ' GetInstance takes the plain id, so 6 finds the column although its map key is -6; an id no
    ' member has, 8, gives Nothing.
    Assert.Same(beam, RevitUtil.GetInstance(m.Members(), 5))
    Assert.Same(column, RevitUtil.GetInstance(m.Members(), 6))
    Assert.Null(RevitUtil.GetInstance(m.Members(), 8))

    RevitUtil.SetParameter(grid1, G.GSA_Grid_Line, 4)
    RevitUtil.SetParameter(grid2, G.GSA_Grid_Line, 2)
    RevitUtil.SetParameter(m.Level(10), G.GSA_Grid_Plane, 3)
    ' Every element of the document goes in, so the grid and level maps must pick their own kind
    ' out of a mixed set.
    Dim others As New ElementSet()
    For Each e As Element In New FilteredElementCollector(m.Doc)
      others.Insert(e)
    Next
    Dim grids = RevitUtil.GetGridInstanceMap(others)
    ' Grid ids 4 and 2 come back sorted as 2, 4.
    Assert.Equal({2, 4}, grids.Keys.ToArray())
    Assert.Same(grid1, grids(4))
    Assert.Equal(4, RevitUtil.GetGridID(grid1))
    Dim levels = RevitUtil.GetLevelInstanceMap(others)
    Assert.Equal({3}, levels.Keys.ToArray())
    Assert.Same(m.Level(10), levels(3))
    Assert.Equal(3, RevitUtil.GetLevelID(m.Level(10)))
    ' Level 0 never had GSA_Grid_Plane set, so its id is -1.
    Assert.Equal(-1, RevitUtil.GetLevelID(m.Level(0)))
  End Sub

  <Fact>
  Public Sub WithoutTheParametersIdsAreMinusOne()
    Dim m As New ModelHelper(0)
    Dim grid As Grid = m.Doc.Create.NewGrid(m.UiApp.Application.Create.NewLineBound(New XYZ(0, 0, 0), New XYZ(0, 30, 0)))
    ' Here CreateSharedParameter is never called, and both lookups still return -1.
    Assert.Equal(-1, RevitUtil.GetGridID(grid))
    Assert.Equal(-1, RevitUtil.GetLevelID(m.Level(0)))
  End Sub
End Class
