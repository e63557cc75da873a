Namespace Global.Pellenex.Gsa.DotNetHelpers

  ''' <summary>
  ''' Wraps GSA's COM automation object. Records are read with GWA commands; their fields are
  ''' PROP_SEC,num,name,comment,material,description / NODE,num,x,y,z /
  ''' EL or MEMB,num,type,section,node 1,node 2.
  ''' </summary>
  Public Class GsaComUtil

    Public Enum SectionUsage
      NOT_USED
      FRAMING
      COLUMN
    End Enum

    ' GSA's lengths are in metres, Revit's internal ones in feet.
    Public m_cfLength As Double = 3.280839

    Private Const VerticalTol As Double = 0.001

    Private m_GSAObject As Object

    ' Purpose    : Mapping database path
    ' Returns    : The mappings.db beside the program, the one the mapping setting names
    Public ReadOnly Property MappingPath As String
      Get
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mappings.db")
      End Get
    End Property

    ' Purpose    : Opening a model
    ' Inputs     : GSA model file
    ' Returns    : True when GSA opened it
    Public Function Open(ByVal sFileName As String) As Boolean
      m_GSAObject = CreateObject("Gsa.ComAuto")
      Return CInt(m_GSAObject.Open(sFileName)) = 0
    End Function

    Private Function GetRecord(ByVal sKeyword As String, ByVal iNum As Integer) As String()
      Dim sLine As String = CStr(m_GSAObject.GwaCommand("GET," & sKeyword & "," & iNum.ToString()))
      If String.IsNullOrEmpty(sLine) Then Return Nothing
      Return sLine.Split(","c)
    End Function

    Private Function Highest(ByVal sKeyword As String) As Integer
      Return CInt(m_GSAObject.GwaCommand("HIGHEST," & sKeyword))
    End Function

    ' Purpose    : Highest section number
    Public Function HighestSection() As Integer
      Return Highest("PROP_SEC")
    End Function

    ' Purpose    : Reading a section
    ' Inputs     : Section number
    ' Returns    : False when there is no such section; else its name, comment, material and description
    Public Function Section(ByVal iSec As Integer, ByRef sName As String, ByRef sComment As String, ByRef iMat As Integer, ByRef sDesc As String) As Boolean
      Dim sFields As String() = GetRecord("PROP_SEC", iSec)
      If sFields Is Nothing OrElse sFields.Length < 6 Then Return False
      sName = sFields(2)
      sComment = sFields(3)
      Integer.TryParse(sFields(4), iMat)
      sDesc = sFields(5)
      Return True
    End Function

    Private Function NodeCoor(ByVal iNode As Integer) As Double()
      Dim sFields As String() = GetRecord("NODE", iNode)
      Return New Double() {CDbl(Val(sFields(2))), CDbl(Val(sFields(3))), CDbl(Val(sFields(4)))}
    End Function

    ' Purpose    : Section usage
    ' Inputs     : "EL" or "MEMB", section number, usage of vertical and of inclined ones ("FRAMING" or "COLUMN"), by member type
    ' Returns    : How the first element or member that uses the section uses it; NOT_USED when none does
    Public Function SectionUsageType(ByVal ELOrMe As String, ByVal iSec As Integer, ByVal strVer As String, ByVal strInc As String, ByVal bMemberType As Boolean) As SectionUsage
      For i As Integer = 1 To Highest(ELOrMe)
        Dim sFields As String() = GetRecord(ELOrMe, i)
        If sFields Is Nothing OrElse sFields.Length < 6 OrElse Val(sFields(3)) <> iSec Then Continue For
        If bMemberType Then
          If sFields(2).Trim().ToUpper() = "COLUMN" Then Return SectionUsage.COLUMN
          Return SectionUsage.FRAMING
        End If
        Dim dStart As Double() = NodeCoor(CInt(sFields(4)))
        Dim dEnd As Double() = NodeCoor(CInt(sFields(5)))
        Dim strUsage As String = "FRAMING"
        If Utils.IsApproxEqual(dStart(0), dEnd(0), VerticalTol) AndAlso Utils.IsApproxEqual(dStart(1), dEnd(1), VerticalTol) Then
          strUsage = strVer
        ElseIf Not Utils.IsApproxEqual(dStart(2), dEnd(2), VerticalTol) Then
          strUsage = strInc
        End If
        If strUsage.ToUpper() = "COLUMN" Then Return SectionUsage.COLUMN
        Return SectionUsage.FRAMING
      Next
      Return SectionUsage.NOT_USED
    End Function

    ' Purpose    : Revit family of a section
    ' Inputs     : Section description, usage
    ' Returns    : The family; typeName, bFound and bIsCatalogue as found: a mapping in the database,
    '              else a catalogue section ("CAT <shape> <section>") as a trial
    Public Function SectionToRevitFamily(ByVal sDesc As String, ByVal usage As SectionUsage, ByRef typeName As String, ByRef bFound As Boolean, ByRef bIsCatalogue As Boolean) As String
      Dim sFamily As String = ""
      Dim sKey As String = Global.Pellenex.Gsa.GsRevit.RevitUtil.GetRealDesc(sDesc)
      bIsCatalogue = False
      typeName = Global.Pellenex.Gsa.GsRevit.RevitUtil.NameToRevit(sKey, usage, Me, sFamily, bFound)
      If bFound Then Return sFamily
      Dim sParts As String() = sKey.Split(New Char() {"%"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
      If sParts.Length >= 3 AndAlso sParts(0) = "CAT" Then
        bFound = True
        bIsCatalogue = True
        typeName = sParts(2)
        Return sParts(1)
      End If
      typeName = ""
      Return ""
    End Function

  End Class

End Namespace
