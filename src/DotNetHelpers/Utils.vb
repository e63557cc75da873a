Namespace Global.Pellenex.Gsa.DotNetHelpers

  Public Class Utils

    ' Purpose    : Approximate equality
    ' Inputs     : Two values, tolerance
    ' Returns    : True when the values differ by at most the tolerance
    Shared Function IsApproxEqual(ByVal dValue1 As Double, ByVal dValue2 As Double, ByVal dTol As Double) As Boolean
      Return Math.Abs(dValue1 - dValue2) <= dTol
    End Function

    ' Purpose    : Searching a file
    ' Inputs     : Folder, file name
    ' Returns    : The folder, searched with its subfolders, that holds the file, or Nothing
    Shared Function SearchFile(ByVal strFolder As String, ByVal strFileName As String) As String
      Dim strFiles As String() = IO.Directory.GetFiles(strFolder, strFileName, IO.SearchOption.AllDirectories)
      If strFiles.Length = 0 Then Return Nothing
      Return IO.Path.GetDirectoryName(strFiles(0))
    End Function

  End Class

End Namespace
