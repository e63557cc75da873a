' A parameter found by name, and a parameter's value as text.
Public Class ParameterTests

  <Fact>
  Public Sub ParameterFromNameFindsByExactName()
    Dim m As New ModelHelper(0, 10)
    Dim symbol As FamilySymbol = m.Symbol("UB203x133x30", "UB.rfa", GsaComUtil.SectionUsage.FRAMING)
    ' The iterator is moved two places before the searches, and the two searches after it still
    ' find h and b.
    Dim iter As ParameterSetIterator = symbol.Parameters.ForwardIterator()
    iter.MoveNext()
    iter.MoveNext()
    Assert.Equal(0.67, RevitUtil.ParameterFromName("h", iter).AsDouble())
    Assert.Equal(0.44, RevitUtil.ParameterFromName("b", iter).AsDouble())
    ' Names match exactly: "B" does not find "b".
    Assert.Null(RevitUtil.ParameterFromName("B", iter))
    ' ParameterFromName1 returns Nothing for "b" on the same iterator where ParameterFromName
    ' found it.
    Assert.Null(RevitUtil.ParameterFromName1("b", iter))
    ' Description, Comment and Name each map to a fixed built-in parameter, and any other name
    ' gets DOOR_FRAME_TYPE.
    Assert.Equal(BuiltInParameter.ALL_MODEL_DESCRIPTION, RevitUtil.SecBuilInParameter("Description"))
    Assert.Equal(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS, RevitUtil.SecBuilInParameter("Comment"))
    Assert.Equal(BuiltInParameter.DOOR_NUMBER, RevitUtil.SecBuilInParameter("Name"))
    Assert.Equal(BuiltInParameter.DOOR_FRAME_TYPE, RevitUtil.SecBuilInParameter("Other"))
  End Sub

  <Fact>
  Public Sub ParameterValueStringForEachStorageType()
    Dim m As New ModelHelper(0, 10)
    Dim column As FamilyInstance = m.Column(New XYZ(0, 0, 1.23456789), New XYZ(3, 0, 10))
    ' A double prints with six decimals, so the base offset 1.23456789 above level 0 becomes
    ' "1.234568".
    Assert.Equal("1.234568", RevitUtil.ParameterValueString(column.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)))
    ' An element id prints as "ID: " and its integer value.
    Assert.Equal("ID: " & m.Level(10).Id.IntegerValue, RevitUtil.ParameterValueString(column.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)))
    ' An integer prints as plain digits.
    Assert.Equal("2", RevitUtil.ParameterValueString(column.Parameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM)))
    Dim text As New Parameter(New Definition With {.Name = "Mark"}, StorageType.String, "C1")
    Assert.Equal("C1", RevitUtil.ParameterValueString(text))
    ' StorageType.None gives an empty string, and so does a missing parameter.
    Assert.Equal("", RevitUtil.ParameterValueString(New Parameter(New Definition(), StorageType.None)))
    Assert.Equal("", RevitUtil.ParameterValueString(Nothing))
  End Sub
End Class
