Imports U = Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage
Imports Pellenex.Gsa.GsRevit.mappingsDataSetTableAdapters

' Revit family types from the mapping database, unmapped sections of a GSA model, and the
' table adapters.
Public Class MappingTests

  Private Shared Function OpenModel() As GsaComUtil
    Dim gsa As New GsaComUtil()
    ' A model that fails to open fails the test here rather than later.
    Assert.True(gsa.Open(IO.Path.Combine(ModelHelper.DataDir, "model.gwa")))
    Return gsa
  End Function

  ' Runs the test with the model's two mappings in the database, and takes them out again.
  Private Shared Sub WithMappings(test As Action)
    ' One framing row and one column row are inserted; the Finally deletes them by the same three
    ' values, so they leave the database even when an assertion fails.
    Dim framing As New GsRvt_FramingTableAdapter(), columns As New GsRvt_ColumnsTableAdapter()
    framing.Insert("STD%R%0.4%0.2", "UB203x133x30", "UB")
    columns.Insert("STD%C%0.6", "UC203x203x46", "UC")
    Try
      test()
    Finally
      framing.Delete("STD%R%0.4%0.2", "UB203x133x30", "UB")
      columns.Delete("STD%C%0.6", "UC203x203x46", "UC")
    End Try
  End Sub

  <Fact>
  Public Sub NameToRevitReadsTheTableOfTheUsage()
    Dim gsa As GsaComUtil = OpenModel()
    WithMappings(Sub()
                   Dim family As String = Nothing, found As Boolean
                   ' found and family come back ByRef alongside the returned type name.
                   Assert.Equal("UB203x133x30", RevitUtil.NameToRevit("STD%R%0.4%0.2", U.FRAMING, gsa, family, found))
                   Assert.True(found)
                   Assert.Equal("UB", family)
                   Assert.Equal("UC203x203x46", RevitUtil.NameToRevit("STD%C%0.6", U.COLUMN, gsa, family, found))
                   Assert.Equal("UC", family)
                   ' The column's description asked for as FRAMING is not found: the result is
                   ' empty, found is False, and family, which held "UC" from the call before, is
                   ' reset to "".
                   Assert.Equal("", RevitUtil.NameToRevit("STD%C%0.6", U.FRAMING, gsa, family, found))
                   Assert.False(found)
                   Assert.Equal("", family)
                 End Sub)
  End Sub

  <Fact>
  Public Sub SectionUsageByMemberTypeAndByGeometry()
    Dim gsa As GsaComUtil = OpenModel()
    Assert.Equal(5, gsa.HighestSection())
    ' For MEMB the strings passed in don't settle it: section 1 comes out COLUMN and section 5
    ' FRAMING, each against both strings given.
    Assert.Equal(U.COLUMN, gsa.SectionUsageType("MEMB", 1, "FRAMING", "FRAMING", True))
    Assert.Equal(U.FRAMING, gsa.SectionUsageType("MEMB", 5, "COLUMN", "COLUMN", True))
    ' For EL, section 5 follows the third argument, while section 2 gives COLUMN and section 1
    ' FRAMING against it; section 4 gives NOT_USED.
    Assert.Equal(U.COLUMN, gsa.SectionUsageType("EL", 5, "COLUMN", "FRAMING", False))
    Assert.Equal(U.FRAMING, gsa.SectionUsageType("EL", 5, "FRAMING", "COLUMN", False))
    Assert.Equal(U.COLUMN, gsa.SectionUsageType("EL", 2, "FRAMING", "COLUMN", False))
    Assert.Equal(U.FRAMING, gsa.SectionUsageType("EL", 1, "COLUMN", "COLUMN", False))
    Assert.Equal(U.NOT_USED, gsa.SectionUsageType("EL", 4, "COLUMN", "COLUMN", False))
    Dim name As String = Nothing, comment As String = Nothing, material As Integer, desc As String = Nothing
    ' Section fills its ByRef arguments and returns True for section 1, False for 6, one past the
    ' highest section, 5.
    Assert.True(gsa.Section(1, name, comment, material, desc))
    Assert.Equal("first beam", comment)
    Assert.False(gsa.Section(6, name, comment, material, desc))
    ' A missing file makes Open return False rather than throw.
    Assert.False(New GsaComUtil().Open(IO.Path.Combine(ModelHelper.DataDir, "none.gwa")))
  End Sub

  <Fact>
  Public Sub UnmappedSectionsOfTheWholeModel()
    Dim gsa As GsaComUtil = OpenModel()
    WithMappings(Sub()
                   Dim dict As New Dictionary(Of String, String)
                   ' Keys join description and usage word; values join description, usage, family
                   ' and type with "@", a single space standing for a missing family or type. The
                   ' two mapped descriptions are left out.
                   RevitUtil.ListofUnmappedSection(gsa, "EL", False, "COLUMN", "FRAMING", dict)
                   Assert.Equal(2, dict.Count)
                   Assert.Equal("STD%I%0.5%0.3%0.02%0.01@Framing@ @ ", dict("STD%I%0.5%0.3%0.02%0.01Framing"))
                   Assert.Equal("CAT UB UB203x133x30@Framing@UB@UB203x133x30", dict("CAT UB UB203x133x30Framing"))
                   dict.Clear()
                   RevitUtil.ListofUnmappedSection(gsa, "EL", False, "COLUMN", "COLUMN", dict)
                   Assert.Equal("STD%I%0.5%0.3%0.02%0.01@Column@ @ ", dict("STD%I%0.5%0.3%0.02%0.01Column"))
                 End Sub)
  End Sub

  <Fact>
  Public Sub UnmappedSectionsOfTheNewSections()
    Dim gsa As GsaComUtil = OpenModel()
    WithMappings(Sub()
                   ' Only sections 3 and 5 are checked; the SymbolSection values are empty.
                   Dim newSections As New SortedList(Of Integer, SymbolSection) From {{3, New SymbolSection()}, {5, New SymbolSection()}}
                   Dim newSecMap As New List(Of String), unMap As New List(Of String), trialMap As New List(Of String)
                   RevitUtil.ListofUnmappedSection(gsa, newSections, "EL", False, "COLUMN", "FRAMING", newSecMap, unMap, trialMap)
                   ' newSecMap lists both new descriptions, but STD%C%0.6 is mapped in the columns
                   ' table, so only the CAT UB section reaches unMap and trialMap.
                   Assert.Equal({"CAT UB UB203x133x30", "STD%C%0.6"}, newSecMap.ToArray())
                   Assert.Equal({"Used as Framing in GSA:- CAT UB UB203x133x30"}, unMap.ToArray())
                   ' trialMap adds the family and type found for the section, with the family
                   ' written as an .rfa file name.
                   Assert.Equal({"Used as Framing in GSA:- CAT UB UB203x133x30 - UB - UB203x133x30.rfa"}, trialMap.ToArray())
                 End Sub)
  End Sub

  <Theory>
  <InlineData("Framing")>
  <InlineData("Columns")>
  Public Sub TableAdapterStoresTheMappings(table As String)
    ' Declared As Object so the calls bind late and one body drives either adapter class.
    Dim adapter As Object, data As New mappingsDataSet()
    Dim dt As DataTable
    If table = "Framing" Then
      adapter = New GsRvt_FramingTableAdapter() : dt = data.GsRvt_Framing
    Else
      adapter = New GsRvt_ColumnsTableAdapter() : dt = data.GsRvt_Columns
    End If
    ' The row count before the insert is kept to check that the table returns to its size.
    Dim before As Integer = adapter.GetData().Rows.Count
    Assert.Equal(1, adapter.Insert("T-1", "TypeA", "FamA"))
    Try
      adapter.Fill(dt)
      Dim row As DataRow = dt.Rows.Find("T-1")
      Assert.Equal("FamA", row("Revit_Family"))
      row("Revit_Family_Type") = "TypeB"
      ' Each Update overload, by row, table, dataset and row array, writes the one changed row.
      Assert.Equal(1, adapter.Update(row))
      row("Revit_Family_Type") = "TypeC"
      Assert.Equal(1, adapter.Update(dt))
      row("Revit_Family_Type") = "TypeD"
      Assert.Equal(1, adapter.Update(data))
      row("Revit_Family_Type") = "TypeE"
      Assert.Equal(1, adapter.Update(New DataRow() {row}))
      Assert.Equal("TypeE", adapter.GetData().Rows.Find("T-1")("Revit_Family_Type"))
      ' The overload with new then original values renames T-1 to T-2 in one row.
      Assert.Equal(1, adapter.Update("T-2", "TypeF", "FamF", "T-1", "TypeE", "FamA"))
      ' The original type TypeE no longer matches the stored TypeF, so nothing is updated; with
      ' the matching originals the next call updates the row.
      Assert.Equal(0, adapter.Update("TypeG", Nothing, "T-2", "TypeE", "FamF"))
      Assert.Equal(1, adapter.Update("TypeG", Nothing, "T-2", "TypeF", "FamF"))
      Dim changed As DataRow = adapter.GetData().Rows.Find("T-2")
      Assert.Equal("TypeG", changed("Revit_Family_Type"))
      ' Passing Nothing for the family stores a database null.
      Assert.True(changed.IsNull("Revit_Family"))
      ' Nothing as the original family matches that null row.
      Assert.Equal(1, adapter.Delete("T-2", "TypeG", Nothing))
      Assert.Equal(before, adapter.GetData().Rows.Count)
      Assert.Throws(Of ArgumentNullException)(Sub() adapter.Insert(Nothing, "TypeA", "FamA"))
    Finally
      ' Deletes T-1 in case the test stopped before the rename.
      adapter.Delete("T-1", "TypeA", "FamA")
    End Try
  End Sub
End Class
