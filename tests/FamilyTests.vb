Imports U = Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage

' Finding, loading and sizing family types.
Public Class FamilyTests

  <Fact>
  Public Sub LoadFamilySymbolFromTheLibrary()
    Dim m As New ModelHelper(0)
    ' FindFile returns the library folder that holds the file, ending in a backslash, and Nothing
    ' when no folder has it.
    Assert.Equal(IO.Path.Combine(ModelHelper.DataDir, "library", "steel") & "\", RevitUtil.FindFile(m.UiApp, "UB.rfa"))
    Assert.Null(RevitUtil.FindFile(m.UiApp, "Gone.rfa"))
    Dim name As String = "UB203x133x30", uid As String = Nothing
    ' On success the name argument is rewritten in the family>type form and uid receives the
    ' type's UniqueId; a type that the file lacks gives False.
    Assert.True(RevitUtil.LoadFamilySymbol(m.UiApp, name, "UB.rfa", "UB", uid, U.FRAMING, False))
    Assert.Equal("UB>UB203x133x30", name)
    Dim symbol As FamilySymbol = DirectCast(m.Doc.Element(uid), FamilySymbol)
    Assert.Equal("Structural Framing", symbol.Category.Name)
    Assert.False(RevitUtil.LoadFamilySymbol(m.UiApp, "UB999", "UB.rfa", "UB", uid, U.FRAMING, False))

    ' Without override a loaded type is taken as it is; with it, the file's values come back.
    symbol.Parameter("b").Set(9.0)
    Assert.True(RevitUtil.LoadFamilySymbol(m.UiApp, "UB203x133x30", "UB.rfa", "UB", uid, U.FRAMING, False))
    Assert.Equal(9.0, symbol.Parameter("b").AsDouble())
    name = "UB203x133x30"
    Assert.True(RevitUtil.LoadFamilySymbol(m.UiApp, name, "UB.rfa", "UB", uid, U.FRAMING, True))
    Assert.Equal(0.44, symbol.Parameter("b").AsDouble())
    ' Reloading keeps the same type object, so uid still names the type that was edited.
    Assert.Equal(symbol.UniqueId, uid)

    ' A file that is not in the library: a loaded type of that name and usage serves.
    name = "UB203x133x30"
    Assert.True(RevitUtil.LoadFamilySymbol(m.UiApp, name, "Gone.rfa", "UB", uid, U.FRAMING, False))
    Assert.Equal("UB>UB203x133x30", name)
    ' The loaded UB type is framing, so asking for a column when the file is missing finds
    ' nothing.
    Assert.False(RevitUtil.LoadFamilySymbol(m.UiApp, "UB203x133x30", "Gone.rfa", "UB", uid, U.COLUMN, False))
  End Sub

  <Fact>
  Public Sub SymbolExistByNameUsageAndUid()
    Dim m As New ModelHelper(0)
    Dim ub As FamilySymbol = m.Symbol("UB203x133x30", "UB.rfa", U.FRAMING)
    Dim uc As FamilySymbol = m.Symbol("UC203x203x46", "UC.rfa", U.COLUMN)
    Dim found As FamilySymbol = Nothing
    Assert.True(RevitUtil.SymbolExist("UC203x203x46", "UC", m.UiApp, found, U.COLUMN))
    Assert.Same(uc, found)
    ' A matching name alone is not enough, because the usage must match too, and NOT_USED matches
    ' neither loaded type here.
    Assert.False(RevitUtil.SymbolExist("UC203x203x46", "UC", m.UiApp, found, U.FRAMING))
    Assert.False(RevitUtil.SymbolExist("UB203x133x30", "UB", m.UiApp, found, U.NOT_USED))
    Dim name As String = Nothing
    ' The UniqueId overload reports the type's name in the family>type form.
    Assert.True(RevitUtil.SymbolExist(ub.UniqueId, name, m.UiApp))
    Assert.Equal("UB>UB203x133x30", name)
    Assert.False(RevitUtil.SymbolExist("no-such-uid", name, m.UiApp))
  End Sub

  <Fact>
  Public Sub LoadFamilyMakesASizedType()
    Dim m As New ModelHelper(0)
    Dim dims As New SortedList From {{"b", 1.5}, {"zz", 2.0}}
    Dim name As String = "UB999", uid As String = Nothing
    ' The dimension zz names no parameter of the type and is passed over without making the call
    ' fail.
    Assert.True(RevitUtil.LoadFamily(m.UiApp, "UB.rfa", name, dims, uid))
    Assert.Equal("UB>UB999", name)
    Dim made As FamilySymbol = DirectCast(m.Doc.Element(uid), FamilySymbol)
    Assert.Equal(1.5, made.Parameter("b").AsDouble())
    Assert.Equal(0.83, made.Parameter("h").AsDouble())
    ' This count is the same after the second call, so reusing the type adds none.
    Assert.Equal(3, made.Family.Symbols.Cast(Of FamilySymbol)().Count())

    ' The type is there now: it is reused and sized again.
    Dim uid2 As String = Nothing
    name = "UB999"
    dims("b") = 1.6
    Assert.True(RevitUtil.LoadFamily(m.UiApp, "UB.rfa", name, dims, uid2))
    Assert.Equal(uid, uid2)
    Assert.Equal(1.6, made.Parameter("b").AsDouble())
    Assert.Equal(3, made.Family.Symbols.Cast(Of FamilySymbol)().Count())
    ' A dimension that is not a number makes the call fail, as does a family file that is not in
    ' the library.
    dims("b") = "wide"
    Assert.False(RevitUtil.LoadFamily(m.UiApp, "UB.rfa", name, dims, uid2))
    Assert.False(RevitUtil.LoadFamily(m.UiApp, "Gone.rfa", "X", dims, uid2))
  End Sub
End Class
