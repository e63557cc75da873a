Imports System.Windows.Forms

' Jobs 22 to 24: the mapping grid, on a real DataGridView under Xvfb. Dialogs and message boxes
' are answered as a person would, with xdotool typing into them.
Public Class GridTests

  Private Shared Sub Xdotool(args As String)
    Using p As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & args) With {.UseShellExecute = False})
      p.WaitForExit()
    End Using
  End Sub

  ' Waits for the window with the title, then types the text into it and presses Return.
  Private Shared Function Answer(title As String, text As String) As Task
    Return Task.Run(Sub()
                      Xdotool($"search --sync --onlyvisible --name ""^{title}$"" windowfocus --sync")
                      Threading.Thread.Sleep(300)
                      If text IsNot Nothing Then Xdotool($"type --delay 20 ""{text}""")
                      Xdotool("key Return")
                    End Sub)
  End Function

  Private Shared Function Grid(table As DataTable, ByRef form As Form) As DataGridView
    form = New Form With {.Text = "Mapping"}
    Dim view As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = table}
    form.Controls.Add(view)
    form.Show()
    Application.DoEvents()
    Return view
  End Function

  Private Shared Function Table(ParamArray rows()() As String) As DataTable
    Dim data As New mappingsDataSet()
    For Each r In rows
      data.GsRvt_Framing.Rows.Add(r)
    Next
    data.GsRvt_Framing.AcceptChanges()
    Return data.GsRvt_Framing
  End Function

  <Fact>
  Public Sub ExportWritesTheHeaderAndEveryRow()
    Dim form As Form = Nothing
    Dim view As DataGridView = Grid(Table({"STD%R%0.4%0.2", "UB203x133x30", "UB"}, {"CAT UC UC203", "UC203x203x46", "UC"}), form)
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "export-test.csv")
    IO.File.Delete(path)
    Dim answered As Task = Answer("Save file", path)
    Assert.True(RevitUtil.ExportCSV(view))
    answered.Wait()
    form.Close()
    Assert.Equal({"GSA_Section_Description,Revit_Family_Type,Revit_Family", "STD%R%0.4%0.2,UB203x133x30,UB", "CAT UC UC203,UC203x203x46,UC"}, IO.File.ReadAllLines(path))
  End Sub

  Private Shared Function Rows(table As DataTable) As String()
    Return table.Select("", "GSA_Section_Description").Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
  End Function

  <Fact>
  Public Sub ImportAppendsNewAndReplacesExistingDescriptions()
    Dim form As Form = Nothing
    Dim dt As DataTable = Table({"A", "TA", "FA"}, {"B", "TB", "FB"})
    Dim view As DataGridView = Grid(dt, form)
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "import-test.csv")
    IO.File.WriteAllLines(path, {"GSA_Section_Description,Revit_Family_Type,Revit_Family", "B,TB2,FB2", "C,TC,FC"})
    Dim answered As Task = Answer("Open File Dialog", path)
    Assert.True(RevitUtil.ImportCSV(dt, view))
    answered.Wait()
    Assert.Equal({"A|TA|FA", "B|TB2|FB2", "C|TC|FC"}, Rows(dt))
    Assert.Equal(4, view.Rows.Count)

    IO.File.WriteAllLines(path, {"Description,Type,Family", "D,TD,FD"})
    answered = Answer("Open File Dialog", path)
    Assert.True(RevitUtil.ImportCSV(dt, view))
    answered.Wait()
    form.Close()
    Assert.Equal(3, dt.Rows.Count)
  End Sub

  <Fact>
  Public Sub PasteAppendsReplacesAndReportsDuplicates()
    Dim form As Form = Nothing
    Dim dt As DataTable = Table({"A", "TA", "FA"}, {"B", "TB", "FB"})
    Dim view As DataGridView = Grid(dt, form)
    Clipboard.SetText("B" & vbTab & "TB2" & vbTab & "FB2" & vbLf & "C,TC,FC" & vbLf & "D,TD" & vbLf)
    Dim answered As Task = Answer("", Nothing)
    Assert.True(RevitUtil.PasteClipboard(view, dt))
    answered.Wait()
    form.Close()
    Assert.Equal({"A|TA|FA", "B|TB2|FB2", "C|TC|FC"}, Rows(dt))
  End Sub

  <Fact>
  Public Sub CopyAndDeleteRecords()
    Dim form As Form = Nothing
    Dim dt As DataTable = Table({"A", "TA", "FA"}, {"B", "TB", "FB"}, {"C", "TC", "FC"})
    Dim view As DataGridView = Grid(dt, form)
    view.ClearSelection()
    view.Rows(1).Cells(0).Selected = True
    view.Rows(1).Cells(1).Selected = True
    RevitUtil.CopyClipboard(view)
    Assert.Equal("B" & vbTab & "TB", Clipboard.GetText().Trim())

    dt.Rows.Add("D", "TD", "FD")
    Application.DoEvents()
    view.CurrentCell = view.Rows(1).Cells(0)
    RevitUtil.DeleteRecord(view, dt)
    Assert.Equal({"A|TA|FA", "C|TC|FC", "D|TD|FD"}, Rows(dt))
    view.CurrentCell = view.Rows(2).Cells(0)
    RevitUtil.DeleteRecord(view, dt)
    form.Close()
    Assert.Equal({"A|TA|FA", "C|TC|FC"}, Rows(dt))
    Assert.Equal(DataRowState.Deleted, dt.Rows(1).RowState)
  End Sub
End Class
