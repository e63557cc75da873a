Imports Autodesk.Revit.UI

''' <summary>
''' A Revit document on the stand-in with levels, the test family library, and members made
''' through RevitUtil's own calls.
''' </summary>
Public Class ModelHelper
  ''' <summary>
  ''' The data folder next to the test assembly, holding the models and the family library.
  ''' </summary>
  Public Shared ReadOnly DataDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
  Public ReadOnly UiApp As UIApplication
  Public ReadOnly Doc As Document
  ''' <summary>
  ''' Maps each level's elevation to its UniqueId, ordered by RevitUtil's comparer, in the form
  ''' RevitUtil's create and level calls take.
  ''' </summary>
  Public ReadOnly Levels As New SortedList(Of Double, String)(RevitUtil.ElevationComparer())

  Public Sub New(ParamArray elevations() As Double)
    ' Fixes the culture so numbers turned into text, such as "1.234568", don't depend on the
    ' machine's settings.
    Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    Dim app As New Autodesk.Revit.ApplicationServices.Application()
    ' Registers data/library under the name Steel as a library path.
    app.SetLibraryPaths(New Dictionary(Of String, String) From {{"Steel", IO.Path.Combine(DataDir, "library")}})
    Doc = app.NewProjectDocument("")
    UiApp = New UIApplication(app) With {.ActiveUIDocument = New UIDocument(Doc)}
    ' SortedList.Add throws on a repeated elevation, so each elevation may be given once.
    For Each elevation As Double In elevations
      Levels.Add(elevation, Doc.Create.NewLevel(elevation).UniqueId)
    Next
  End Sub

  Public Function Level(elevation As Double) As Level
    ' Looks up by exact elevation; an elevation with no level throws KeyNotFoundException.
    Return DirectCast(Doc.Element(Levels(elevation)), Level)
  End Function

  Public Function Symbol(typeName As String, fileName As String, usage As GsaComUtil.SectionUsage) As FamilySymbol
    Dim uid As String = Nothing
    ' The loaded symbol's UniqueId comes back through uid.
    Assert.True(RevitUtil.LoadFamilySymbol(UiApp, typeName, fileName, IO.Path.GetFileNameWithoutExtension(fileName), uid, usage, False))
    Return DirectCast(Doc.Element(uid), FamilySymbol)
  End Function

  Public Function Beam(pStart As XYZ, pEnd As XYZ, Optional startOffset As XYZ = Nothing, Optional endOffset As XYZ = Nothing, Optional pMid As XYZ = Nothing) As FamilyInstance
    ' The flag before the offsets is True only when no start offset is given; a missing offset
    ' becomes a zero vector, and the arc flag is set only when pMid is given.
    Return RevitUtil.CreateFamilyInstance_Framing(UiApp, Symbol("UB203x133x30", "UB.rfa", GsaComUtil.SectionUsage.FRAMING), StructuralType.Beam, Levels, pStart, pEnd, 0, startOffset Is Nothing, If(startOffset, New XYZ(0, 0, 0)), If(endOffset, New XYZ(0, 0, 0)), pMid IsNot Nothing, pMid)
  End Function

  Public Function Column(pStart As XYZ, pEnd As XYZ, Optional dBeta As Double = 0) As FamilyInstance
    ' Every column goes through the overload with no offsets.
    Return RevitUtil.CreateFamilyInstance_Column(UiApp, Symbol("UC203x203x46", "UC.rfa", GsaComUtil.SectionUsage.COLUMN), Levels, pStart, pEnd, dBeta, True, Nothing, Nothing)
  End Function

  Public Function Members() As ElementSet
    Dim eleSet As New ElementSet()
    ' Takes every FamilyInstance in the document, including ones with no GSA id.
    For Each e As Element In New FilteredElementCollector(Doc).OfClass(GetType(FamilyInstance))
      eleSet.Insert(e)
    Next
    Return eleSet
  End Function

  Public Shared Sub AssertXYZ(expected As XYZ, actual As XYZ)
    ' Points match when they lie less than 0.000001 apart.
    Assert.True(expected.Subtract(actual).GetLength() < 0.000001, $"expected ({expected.X}, {expected.Y}, {expected.Z}), got ({actual.X}, {actual.Y}, {actual.Z})")
  End Sub
End Class
