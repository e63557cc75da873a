Imports G = Pellenex.Gsa.GsRevit.RevitUtil.GSAParameter

' GSA references, the Explicit flag and section details stored on members, levels and grids.
Public Class ReferenceTests

  Private Shared Function Model(bEle As Boolean, ByRef beam As FamilyInstance, ByRef column As FamilyInstance) As ModelHelper
    RevitUtil.fnDeleteSharedParameterFile()
    Dim m As New ModelHelper(0, 10)
    beam = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    column = m.Column(New XYZ(0, 0, 0), New XYZ(0, 0, 10))
    m.Doc.Create.NewGrid(m.UiApp.Application.Create.NewLineBound(New XYZ(0, 0, 0), New XYZ(0, 30, 0)))
    RevitUtil.CreateSharedParameter(m.UiApp, bEle)
    RevitUtil.fnDeleteSharedParameterFile()
    Return m
  End Function

  <Fact>
  Public Sub GsaIdsAreStoredAndReadBack()
    Dim beam As FamilyInstance = Nothing, column As FamilyInstance = Nothing
    Model(True, beam, column)
    ' A True result means the reference was written; the beam gets "12" in both its member and
    ' element references.
    Assert.True(RevitUtil.SetGSAIDToMemberAndElement(beam, "12"))
    Assert.True(RevitUtil.SetGSAIDToMemberAndElement(column, "7"))
    Assert.Equal("12", RevitUtil.FindGSAID(beam))
    Assert.Equal("12", beam.Parameter("GSA Element Reference").AsString())
    Dim id As Integer
    ' The Integer overload parses the stored text, so "7" comes back as 7.
    Assert.True(RevitUtil.FindGSAID(column, id))
    Assert.Equal(7, id)
    ' bSetIfBlank keeps the value that is there.
    Assert.True(RevitUtil.SetGSAIDToMemberAndElement(beam, "99", True))
    Assert.Equal("12", RevitUtil.FindGSAID(beam))
    ' A Nothing id is refused with False.
    Assert.False(RevitUtil.SetGSAIDToMemberAndElement(beam, Nothing))

    ' Rebuilds the model without element references, so beam and column now point at the new
    ' model's elements.
    Model(False, beam, column)
    ' A "%" in the id is stored as a space, so "3%1" becomes "3 1".
    RevitUtil.SetGSAIDToMemberAndElement(beam, "3%1")
    Assert.Equal("3 1", beam.Parameter("GSA Member Reference").AsString())
    ' "3 1" still gives True while id stays 0, so True does not mean the text was a number.
    Assert.True(RevitUtil.FindGSAID(beam, id))
    Assert.Equal(0, id)
  End Sub

  <Fact>
  Public Sub ParametersOfLevelsAndGridsAndTheExplicitFlag()
    Dim beam As FamilyInstance = Nothing, column As FamilyInstance = Nothing
    Dim m As ModelHelper = Model(False, beam, column)
    ' SetParameter takes an integer and stores it as text, so 4 reads back as "4".
    RevitUtil.SetParameter(m.Level(10), G.GSA_Grid_Plane, 4)
    Assert.Equal("4", RevitUtil.GetParameter(m.Level(10), G.GSA_Grid_Plane).AsString())
    Dim grid As Grid = New FilteredElementCollector(m.Doc).OfClass(GetType(Grid)).Cast(Of Grid)().Single()
    RevitUtil.SetParameter(grid, G.GSA_Grid_Line, 2)
    Assert.Equal("2", RevitUtil.GetParameter(grid, G.GSA_Grid_Line).AsString())
    RevitUtil.SetParameter(beam, G.GSA_Section_Reference_F, 5)
    Assert.Equal("5", RevitUtil.GetParameter(beam, G.GSA_Section_Reference_F).AsString())
    ' The model was built with bEle False, so the element reference is missing and GetParameter
    ' returns Nothing instead of failing.
    Assert.Null(RevitUtil.GetParameter(beam, G.GSA_Element_Reference_F))

    ' The value is preset to "x" to show that IsExplicit overwrites it with Nothing when the
    ' beam's Explicit has never been set.
    Dim value As String = "x"
    Assert.False(RevitUtil.IsExplicit(beam, value))
    Assert.Null(value)
    ' An empty string is returned as "" rather than Nothing, but it still does not count as
    ' explicit.
    column.Parameter("Explicit").Set("")
    Assert.False(RevitUtil.IsExplicit(column, value))
    Assert.Equal("", value)
    RevitUtil.SetExplicit(beam, 7)
    RevitUtil.SetExplicit(column, 8)
    Assert.True(RevitUtil.IsExplicit(beam, value))
    Assert.Equal("7", value)
    Assert.Equal("8", column.Parameter("Explicit").AsString())
    ' Searches the document's elements: 8 is held by the column, and no element holds 9.
    Assert.True(RevitUtil.IsExplicitInSharedParameter(m.UiApp, 8))
    Assert.False(RevitUtil.IsExplicitInSharedParameter(m.UiApp, 9))
  End Sub

  <Fact>
  Public Sub SectionDetailsAreStoredAndReadBack()
    Dim beam As FamilyInstance = Nothing, column As FamilyInstance = Nothing
    Model(False, beam, column)
    Assert.Equal(0, RevitUtil.FindGSASectionRefrence(column))
    Dim sec As New SymbolSection With {.GsaSecName = "UC%203", .GsaDesc = "CAT%UC%UC203x203x46", .GsaSecNum = 3, .uid = "u-1"}
    Assert.True(RevitUtil.SetSectionDetailTosharedParameter(column, sec))
    Assert.Equal("UC 203", RevitUtil.FindGSASectionName(column))
    Assert.Equal("CAT UC UC203x203x46", RevitUtil.FindGSASectionDesc(column))
    Assert.Equal(3, RevitUtil.FindGSASectionRefrence(column))
    Assert.True(RevitUtil.FindGSASectionUID(column))
    Assert.Equal("u-1", column.Parameter("GSA Section UniqueID").AsString())
    ' The beam's section name was never set and reads as Nothing, unlike the "" given when the
    ' parameter is missing.
    Assert.Null(RevitUtil.FindGSASectionName(beam))

    ' bSetIfBlank keeps what is there and fills what is blank.
    RevitUtil.SetSectionDetailTosharedParameter(column, New SymbolSection With {.GsaSecName = "Other", .GsaSecNum = 9}, True)
    ' With bSetIfBlank, the existing "UC 203" survives the call that passed "Other".
    Assert.Equal("UC 203", RevitUtil.FindGSASectionName(column))
    ' The beam's fields are blank, so bSetIfBlank fills them: the name becomes "UB" and section
    ' number 0 gives reference 0.
    RevitUtil.SetSectionDetailTosharedParameter(beam, New SymbolSection With {.GsaSecName = "UB", .GsaSecNum = 0}, True)
    Assert.Equal("UB", RevitUtil.FindGSASectionName(beam))
    Assert.Equal(0, RevitUtil.FindGSASectionRefrence(beam))
  End Sub

  <Fact>
  Public Sub WithoutTheParametersNothingIsFound()
    ' CreateSharedParameter is never called, so the beam has no GSA parameters at all.
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Assert.False(RevitUtil.SetGSAIDToMemberAndElement(beam, "1"))
    Assert.Null(RevitUtil.FindGSAID(beam))
    Dim id As Integer = 5
    Assert.False(RevitUtil.FindGSAID(beam, id))
    ' Missing parameters give -1 for the reference, "" for the name and description and False for
    ' the UID.
    Assert.Equal(-1, RevitUtil.FindGSASectionRefrence(beam))
    Assert.Equal("", RevitUtil.FindGSASectionName(beam))
    Assert.Equal("", RevitUtil.FindGSASectionDesc(beam))
    Assert.False(RevitUtil.FindGSASectionUID(beam))
  End Sub
End Class
