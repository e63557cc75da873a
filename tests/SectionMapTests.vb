' Section number bookkeeping.
Public Class SectionMapTests

  <Fact>
  Public Sub EditSectionMapGivesSharedNumbersNumbersOfTheirOwn()
    ' Sections a, b and c all claim number 2, while d alone has 5.
    Dim a As New SymbolSection With {.uid = "a", .GsaSecNum = 2}, b As New SymbolSection With {.uid = "b", .GsaSecNum = 2}
    Dim c As New SymbolSection With {.uid = "c", .GsaSecNum = 2}, d As New SymbolSection With {.uid = "d", .GsaSecNum = 5}
    Dim secMap As New SortedList(Of Integer, SymbolSection) From {{1, a}, {2, b}, {3, c}, {4, d}}
    Dim uids As New SortedList(Of String, Integer) From {{"a", 2}, {"b", 2}, {"c", 2}, {"d", 5}}
    ' EditSectionMap renumbers the sections that share a number so each section ends with its own,
    ' leaves d's unique 5 alone, and writes the new numbers back into uids, as the loop below
    ' checks.
    RevitUtil.EditSectionMap(secMap, uids)
    Dim numbers = secMap.Values.Select(Function(s) s.GsaSecNum).ToList()
    Assert.Equal(4, numbers.Distinct().Count())
    Assert.Equal(5, d.GsaSecNum)
    For Each s As SymbolSection In secMap.Values
      Assert.Equal(s.GsaSecNum, uids(s.uid))
    Next
    Assert.True(RevitUtil.IsSectionNumberExist(5, secMap))
    ' The search looks at GsaSecNum values, not map keys, so key 1 does not make 1 exist.
    Assert.False(RevitUtil.IsSectionNumberExist(1, secMap))
    ' Returns the sections that carry the number; only d has 5.
    Assert.Equal({d}, RevitUtil.FindSectionNumber(5, secMap).ToArray())
  End Sub

  <Fact>
  Public Sub SectionNumbersInListsAndUidMaps()
    Assert.True(RevitUtil.IsSectionNumberExist(3, New List(Of Integer) From {1, 3}))
    Assert.False(RevitUtil.IsSectionNumberExist(2, New List(Of Integer) From {1, 3}))
    Dim uids As New SortedList(Of String, Integer) From {{"a", 4}, {"z", 0}}
    Assert.True(RevitUtil.IsSectionNumberExist("a", uids))
    ' A uid mapped to 0 counts as having no number, the same as the absent "q".
    Assert.False(RevitUtil.IsSectionNumberExist("z", uids))
    Assert.False(RevitUtil.IsSectionNumberExist("q", uids))
    ' Order does not matter: {1,2,3} matches {3,1,2}.
    Assert.True(RevitUtil.CompareList(New List(Of Integer) From {1, 2, 3}, New List(Of Integer) From {3, 1, 2}))
    ' The lists differ in length, so they do not match even though they share the same values.
    Assert.False(RevitUtil.CompareList(New List(Of Integer) From {1, 2}, New List(Of Integer) From {1, 2, 2}))
    Assert.False(RevitUtil.CompareList(New List(Of Integer) From {1, 4}, New List(Of Integer) From {1, 2}))
  End Sub
End Class
