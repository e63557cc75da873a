Public Class Smoke
  <Fact>
  Public Sub Works()
    Dim g As New GsaComUtil()
    Assert.True(g.Open(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "model.gwa")))
    Assert.Equal(5, g.HighestSection())
    Dim found As Boolean
    Assert.Equal("", RevitUtil.NameToRevit("x", GsaComUtil.SectionUsage.FRAMING, g, "", found))
    Dim t As New mappingsDataSetTableAdapters.GsRvt_FramingTableAdapter()
    Assert.Equal(0, t.GetData().Rows.Count)
  End Sub
End Class
