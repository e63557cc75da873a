Namespace Global.Pellenex.Gsa.DotNetHelpers

  ''' <summary>
  ''' One line of a CSV file, a field a string.
  ''' </summary>
  Public Class CsvRow
    Inherits List(Of String)
  End Class

  Public Class CsvFileWriter
    Inherits IO.StreamWriter

    Public Sub New(ByVal strFileName As String)
      MyBase.New(strFileName)
    End Sub

    ' Purpose    : Writing a row
    ' Inputs     : Row
    ' Notes      : A field that holds a comma, a quote or a line break is quoted, its quotes doubled.
    Public Sub WriteRow(ByVal row As CsvRow)
      Dim strFields As New List(Of String)
      For Each strField As String In row
        If strField.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
          strField = """" & strField.Replace("""", """""") & """"
        End If
        strFields.Add(strField)
      Next
      WriteLine(String.Join(",", strFields))
    End Sub
  End Class

  Public Class CsvFileReader
    Inherits IO.StreamReader

    Public Sub New(ByVal strFileName As String)
      MyBase.New(strFileName)
    End Sub

    ' Purpose    : Reading a row
    ' Inputs     : Row, cleared and filled with the fields of the next line
    ' Returns    : False at the end of the file
    Public Function ReadRow(ByVal row As CsvRow) As Boolean
      Dim strLine As String = ReadLine()
      If strLine Is Nothing Then Return False
      row.Clear()
      Dim iPos As Integer = 0
      Do
        Dim strField As New Text.StringBuilder
        If iPos < strLine.Length AndAlso strLine(iPos) = """"c Then
          ' A quoted field runs to the lone closing quote; a doubled quote stands for one.
          iPos += 1
          Do
            If iPos >= strLine.Length Then
              Dim strNext As String = ReadLine()
              If strNext Is Nothing Then Exit Do
              strField.Append(ControlChars.Lf)
              strLine = strNext
              iPos = 0
            ElseIf strLine(iPos) <> """"c Then
              strField.Append(strLine(iPos))
              iPos += 1
            ElseIf iPos + 1 < strLine.Length AndAlso strLine(iPos + 1) = """"c Then
              strField.Append(""""c)
              iPos += 2
            Else
              iPos += 1
              Exit Do
            End If
          Loop
        End If
        Dim iComma As Integer = strLine.IndexOf(","c, Math.Min(iPos, strLine.Length))
        If iComma < 0 Then iComma = strLine.Length
        strField.Append(strLine.Substring(iPos, iComma - iPos))
        row.Add(strField.ToString())
        iPos = iComma + 1
      Loop While iPos <= strLine.Length
      Return True
    End Function
  End Class

End Namespace
