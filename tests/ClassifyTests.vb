' Classifying members and making map keys.
Public Class ClassifyTests

  <Fact>
  Public Sub MembersAreClassifiedAndKeyed()
    Dim m As New ModelHelper(0, 10)
    Dim beam As FamilyInstance = m.Beam(New XYZ(0, 0, 10), New XYZ(20, 0, 10))
    Dim column As FamilyInstance = m.Column(New XYZ(0, 0, 0), New XYZ(0, 0, 10))
    Dim other As FamilyInstance = m.Doc.Create.NewFamilyInstance(New XYZ(0, 0, 0), beam.Symbol, m.Level(0), StructuralType.NonStructural)
    Assert.True(RevitUtil.IsStructural(beam) And RevitUtil.IsFraming(beam) And Not RevitUtil.IsColumn(beam))
    Assert.True(RevitUtil.IsStructural(column) And RevitUtil.IsColumn(column) And Not RevitUtil.IsFraming(column))
    Assert.False(RevitUtil.IsStructural(other) Or RevitUtil.IsFraming(other) Or RevitUtil.IsColumn(other))
    Assert.Equal("FRAMING -", RevitUtil.KeyForMap(beam))
    Assert.Equal("COLUMN -", RevitUtil.KeyForMap(column))
    ' A non-structural instance is neither framing nor column, yet it gets the framing key, as
    ' does KeyForMap with no argument; False and the COLUMN usage give the column key.
    Assert.Equal("FRAMING -", RevitUtil.KeyForMap(other))
    Assert.Equal("FRAMING -", RevitUtil.KeyForMap())
    Assert.Equal("COLUMN -", RevitUtil.KeyForMap(False))
    Assert.Equal("FRAMING -", RevitUtil.KeyForMap(GsaComUtil.SectionUsage.FRAMING))
    Assert.Equal("COLUMN -", RevitUtil.KeyForMap(GsaComUtil.SectionUsage.COLUMN))
  End Sub

  <Fact>
  Public Sub MapKeysAndRealDescriptions()
    ' FormatMapKey trims the text, turns the % into a space and drops the dot, so "
    ' UB%203x133x30.0 " becomes "UB 203x133x300"; Nothing stays Nothing.
    Assert.Equal("UB 203x133x300", RevitUtil.FormatMapKey(" UB%203x133x30.0 "))
    Assert.Null(RevitUtil.FormatMapKey(Nothing))
    ' For a CAT description the trailing % field is dropped and the rest joined by spaces; an STD
    ' description comes back as it is, and Nothing gives an empty string.
    Assert.Equal("CAT UB UB203x133x30", RevitUtil.GetRealDesc("CAT%UB%UB203x133x30%19990312"))
    Assert.Equal("STD%R%0.4%0.2", RevitUtil.GetRealDesc("STD%R%0.4%0.2"))
    Assert.Equal("", RevitUtil.GetRealDesc(Nothing))
  End Sub
End Class
