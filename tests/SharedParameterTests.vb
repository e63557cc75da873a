Imports G = Pellenex.Gsa.GsRevit.RevitUtil.GSAParameter

' The GSA parameters, and creating them as shared parameters.
Public Class SharedParameterTests

  <Fact>
  Public Sub NamesAndGuids()
    Assert.Equal("GSA Element Reference", RevitUtil.GetNameFromParameter(G.GSA_Element_Reference_C))
    Assert.Equal("Explicit", RevitUtil.GetNameFromParameter(G.Explicit_F))
    Assert.Equal("GSA Grid Plane", RevitUtil.GetNameFromParameter(G.GSA_Grid_Plane))
    Dim all = [Enum].GetValues(GetType(G)).Cast(Of G)().ToList()
    Assert.Equal(RevitUtil.GetNameFromParameter(G.GSA_Section_Name_F), RevitUtil.GetNameFromParameter(G.GSA_Section_Name_C))
    Assert.Equal(New Guid("7223EE6B-DAE5-4332-86E9-5AADC00E0A44"), RevitUtil.GetUIDFromParameter(G.GSA_Grid_Line))
    ' Every enum value has its own GUID, and none is Guid.Empty.
    Assert.Equal(all.Count, all.Select(Function(p) RevitUtil.GetUIDFromParameter(p)).Distinct().Count())
    Assert.DoesNotContain(Guid.Empty, all.Select(Function(p) RevitUtil.GetUIDFromParameter(p)))
  End Sub

  ''' <summary>
  ''' Builds the same beam, column and grid as the reference tests, but creates no parameters, so
  ''' each test chooses what to bind.
  ''' </summary>
  Private Shared Function Framed() As ModelHelper
    Dim m As New ModelHelper(0, 10)
    m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    m.Column(New XYZ(0, 0, 0), New XYZ(0, 0, 10))
    m.Doc.Create.NewGrid(m.UiApp.Application.Create.NewLineBound(New XYZ(0, 0, 0), New XYZ(0, 30, 0)))
    Return m
  End Function

  <Fact>
  Public Sub CreateSharedParameterGivesEveryMemberGridAndLevelTheParameters()
    ' Deleting the file first makes the False check below start from nothing.
    RevitUtil.fnDeleteSharedParameterFile()
    Dim m As ModelHelper = Framed()
    Assert.False(RevitUtil.IsGSASharedParameterExist(m.UiApp))
    RevitUtil.CreateSharedParameter(m.UiApp, False)
    Assert.True(RevitUtil.IsGSASharedParameterExist(m.UiApp))
    For Each e As FamilyInstance In m.Members()
      ' With bEle False, each member gets these six parameters but not the element reference.
      For Each name In {"GSA Member Reference", "GSA Section Name", "GSA Section Description", "GSA Section Reference", "GSA Section UniqueID", "Explicit"}
        Assert.NotNull(e.Parameter(name))
      Next
      Assert.Null(e.Parameter("GSA Element Reference"))
    Next
    Assert.NotNull(m.Level(0).Parameter("GSA Grid Plane"))
    Dim grid As Grid = New FilteredElementCollector(m.Doc).OfClass(GetType(Grid)).Cast(Of Grid)().Single()
    Assert.NotNull(grid.Parameter("GSA Grid Line"))

    ' A second document takes the definitions already in the file: the same GUIDs.
    Dim beamGuid As Guid = DirectCast(m.Members().Cast(Of FamilyInstance)().First(Function(e) RevitUtil.IsFraming(e)).Parameter("Explicit").Definition, ExternalDefinition).GUID
    Dim m2 As ModelHelper = Framed()
    ' The file was kept, so the second document takes its definitions from it, and the GUIDs
    ' match.
    RevitUtil.CreateSharedParameter(m2.UiApp, False)
    Dim beam2 As FamilyInstance = m2.Members().Cast(Of FamilyInstance)().First(Function(e) RevitUtil.IsFraming(e))
    Assert.Equal(beamGuid, DirectCast(beam2.Parameter("Explicit").Definition, ExternalDefinition).GUID)

    ' True when a file was removed; a second call finds nothing and returns False.
    Assert.True(RevitUtil.fnDeleteSharedParameterFile())
    Assert.False(RevitUtil.fnDeleteSharedParameterFile())
  End Sub

  <Fact>
  Public Sub SingleCategoryCallsBindTheirOwnCategory()
    RevitUtil.fnDeleteSharedParameterFile()
    Dim m As ModelHelper = Framed()
    ' Only framing gets the element reference here; the column stays without it until its own
    ' call.
    RevitUtil.CreateSharedParameterFraming(m.UiApp, True)
    Dim beam As FamilyInstance = m.Members().Cast(Of FamilyInstance)().First(Function(e) RevitUtil.IsFraming(e))
    Dim column As FamilyInstance = m.Members().Cast(Of FamilyInstance)().First(Function(e) RevitUtil.IsColumn(e))
    Assert.NotNull(beam.Parameter("GSA Element Reference"))
    Assert.Null(column.Parameter("GSA Element Reference"))
    ' The parameter is created under its own GUID, so it is found by it and not created again.
    Dim guid As Guid = RevitUtil.GetUIDFromParameter(G.GSA_Element_Reference_F)
    ' IsSharedParameterExist looks up the definition by GUID for one category.
    Assert.True(RevitUtil.IsSharedParameterExist(m.UiApp, guid, BuiltInCategory.OST_StructuralFraming))
    Assert.NotNull(beam.Parameter(guid))
    ' CreateSharedParameter returns False when the parameter is already there, so nothing is bound
    ' twice.
    Assert.False(RevitUtil.CreateSharedParameter(m.UiApp, "GSAParameter_Framing", G.GSA_Element_Reference_F, BuiltInCategory.OST_StructuralFraming, True, guid))
    RevitUtil.CreateSharedParameterColumn(m.UiApp, False)
    Assert.NotNull(column.Parameter("GSA Member Reference"))
    ' Levels and grids get their parameters only from the grid plane and grid line calls below.
    Assert.Null(m.Level(0).Parameter("GSA Grid Plane"))
    RevitUtil.CreateSharedParameterGridPlane(m.UiApp)
    RevitUtil.CreateSharedParameterGridLine(m.UiApp)
    Assert.NotNull(m.Level(0).Parameter("GSA Grid Plane"))
    Assert.NotNull(New FilteredElementCollector(m.Doc).OfClass(GetType(Grid)).First().Parameter("GSA Grid Line"))
    RevitUtil.fnDeleteSharedParameterFile()
  End Sub

  <Fact>
  Public Sub ACategoryWithoutElementsCountsAsHavingTheParameter()
    ' No grid is placed, so OST_Grids has no elements to check.
    Dim m As New ModelHelper(0)
    Dim guid As Guid = RevitUtil.GetUIDFromParameter(G.GSA_Grid_Line)
    Assert.True(RevitUtil.IsSharedParameterExist(m.UiApp, guid, BuiltInCategory.OST_Grids))
    ' Because the category counts as already having the parameter, CreateSharedParameter returns
    ' False.
    Assert.False(RevitUtil.CreateSharedParameter(m.UiApp, "GSAParameter_Grid", G.GSA_Grid_Line, BuiltInCategory.OST_Grids, True, guid))
    ' The model has a level, so the Levels category is checked, and it lacks the parameter.
    Assert.False(RevitUtil.IsSharedParameterExist(m.UiApp, guid, BuiltInCategory.OST_Levels))
    Assert.False(RevitUtil.IsGSASharedParameterExist(m.UiApp))
  End Sub
End Class
