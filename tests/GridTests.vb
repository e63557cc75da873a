Imports System.Windows.Forms

' The mapping grid, on a real DataGridView under Xvfb. Dialogs and message boxes
' are answered as a person would, with xdotool typing into them.
Public Class GridTests

  Private Shared Function Xdotool(args As String) As Boolean
    Using p As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & args) With {.UseShellExecute = False})
      p.WaitForExit()
      Return p.ExitCode = 0
    End Using
  End Function

  ' Waits for the window with the title, then types the text into it and presses Return; False
  ' when no such window shows. A message box is found by its OK button, which only it has.
  ' xdotool gives up when a window goes while it searches, so the search is tried again.
  Private Shared Function AnswerWindow(title As String, text As String) As Boolean
    Dim deadline As Date = Date.Now.AddSeconds(20)
    Do Until Xdotool($"search --sync --onlyvisible --name ""^{title}$"" windowfocus --sync")
      If Date.Now > deadline Then Return False
    Loop
    Threading.Thread.Sleep(300)
    If text IsNot Nothing Then Xdotool($"type --delay 20 ""{text}""")
    Return Xdotool("key Return")
  End Function

  Private Shared Function Answer(title As String, text As String) As Task(Of Boolean)
    Return Task.Run(Function() AnswerWindow(title, text))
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
    Dim view As DataGridView = Grid(Table({"STD%R%0.4%0.2", "UB203x133x30", "UB"}, {"CAT UC UC203", "UC203x203x46", "UC, ""rolled"""}), form)
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "export-test.csv")
    IO.File.Delete(path)
    Dim answered As Task(Of Boolean) = Answer("Save file", path)
    Assert.True(RevitUtil.ExportCSV(view))
    Assert.True(answered.Result)
    form.Close()
    Assert.Equal({"GSA_Section_Description,Revit_Family_Type,Revit_Family", "STD%R%0.4%0.2,UB203x133x30,UB", "CAT UC UC203,UC203x203x46,""UC, """"rolled"""""""}, IO.File.ReadAllLines(path))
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
    ' The header's columns in another order; a quoted field holds a comma.
    IO.File.WriteAllLines(path, {"Revit_Family,GSA_Section_Description,Revit_Family_Type", "FB2,B,TB2", """FC, """"x"""""",C,TC"})
    Dim answered As Task(Of Boolean) = Answer("Open File Dialog", path)
    Assert.True(RevitUtil.ImportCSV(dt, view))
    Assert.True(answered.Result)
    Assert.Equal({"A|TA|FA", "B|TB2|FB2", "C|TC|FC, ""x"""}, Rows(dt))
    Assert.Equal(4, view.Rows.Count)

    ' A first line without the header names is refused with a message.
    IO.File.WriteAllLines(path, {"Description,Type,Family", "D,TD,FD"})
    answered = Task.Run(Function() AnswerWindow("Open File Dialog", path) AndAlso AnswerWindow("OK", Nothing))
    Assert.False(RevitUtil.ImportCSV(dt, view))
    Assert.True(answered.Result)
    form.Close()
    Assert.Equal(3, dt.Rows.Count)
  End Sub

  <Fact>
  Public Sub PasteAppendsReplacesAndReportsDuplicates()
    Dim form As Form = Nothing
    Dim dt As DataTable = Table({"A", "TA", "FA"}, {"B", "TB", "FB"})
    Dim view As DataGridView = Grid(dt, form)
    Clipboard.SetText("B" & vbTab & "TB2" & vbTab & "FB2" & vbCrLf & "C,TC,FC" & vbLf & "D,TD" & vbCrLf)
    Dim answered As Task(Of Boolean) = Answer("OK", Nothing)
    Assert.True(RevitUtil.PasteClipboard(view, dt))
    Assert.True(answered.Result)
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
