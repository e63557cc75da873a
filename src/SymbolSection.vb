''' <summary>
''' A GSA section and the Revit type it stands for, as kept in the section maps.
''' </summary>
Public Class SymbolSection
  Public GsaSecName As String
  Public GsaDesc As String
  Public uid As String
  Public GsaSecNum As Integer
End Class
