' Stand-in for GSA's COM automation object ("Gsa.ComAuto"), not GSA: it opens a model saved as
' text and answers two GWA commands. No analysis and no other commands.
'
' The model file holds one record a line, its fields comma-separated, the keyword first and the
' record's number second; blank lines and lines starting with "!" are skipped. The records read:
'   PROP_SEC,<num>,<name>,<comment>,<material>,<description>   a section
'   NODE,<num>,<x>,<y>,<z>                                     a node, in metres
'   EL,<num>,<type>,<section>,<node 1>,<node 2>                a 1D element (type BEAM, ...)
'   MEMB,<num>,<type>,<section>,<node 1>,<node 2>              a member (type BEAM or COLUMN)
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Gsa.ComAuto")>
Public Class GsaComAuto
  Private ReadOnly m_records As New Dictionary(Of String, String)
  Private ReadOnly m_highest As New Dictionary(Of String, Integer)

  ' 0 when the model is open, 1 when the file can't be read.
  Public Function Open(fileName As String) As Integer
    If Not File.Exists(fileName) Then Return 1
    m_records.Clear()
    m_highest.Clear()
    For Each line As String In File.ReadAllLines(fileName)
      Dim fields As String() = line.Trim().Split(","c)
      Dim num As Integer
      If fields.Length < 2 OrElse line.StartsWith("!") OrElse Not Integer.TryParse(fields(1), num) Then Continue For
      Dim keyword As String = fields(0).ToUpperInvariant()
      m_records(keyword & "," & num) = line.Trim()
      If Not m_highest.ContainsKey(keyword) OrElse m_highest(keyword) < num Then m_highest(keyword) = num
    Next
    Return 0
  End Function

  ' "GET,<KEYWORD>,<n>" gives the record's line ("" when there is none); "HIGHEST,<KEYWORD>" the
  ' highest number of that keyword (0 when there is none).
  Public Function GwaCommand(command As String) As Object
    Dim fields As String() = command.Split(","c)
    Dim keyword As String = fields(1).Trim().ToUpperInvariant()
    Select Case fields(0).Trim().ToUpperInvariant()
      Case "GET"
        Dim line As String = Nothing
        If m_records.TryGetValue(keyword & "," & CInt(fields(2)), line) Then Return line
        Return ""
      Case "HIGHEST"
        Dim highest As Integer = 0
        m_highest.TryGetValue(keyword, highest)
        Return highest
    End Select
    Return Nothing
  End Function
End Class
