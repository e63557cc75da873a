' Stand-in for the Revit API (Autodesk.Revit.DB.Structure, .Creation, .ApplicationServices and
' .UI), not Revit: the analytical model, the creation calls and the application objects.
Imports System.IO
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.DB.Structure

  Public Enum StructuralType
    NonStructural
    Beam
    Brace
    Column
  End Enum

  Public Enum AnalyticalElementSelector
    StartOrBase
    EndOrTop
  End Enum

  Public Enum AnalyticalCurveType
    RawCurves
  End Enum

  Public Enum AnalyticalCurveSelector
    StartPoint
    EndPoint
  End Enum

  Public Class AnalyticalModelSelector
    Public Property CurveSelector As AnalyticalCurveSelector

    ''' <summary>
    ''' The curve argument is ignored here, whereas Revit's selector takes it as its curve.
    ''' </summary>
    Public Sub New(curve As Curve)
    End Sub
  End Class

  ' The analytical model follows its member as placed, and keeps an offset for each end.
  Public Class AnalyticalModel
    Inherits Element
    Private ReadOnly m_instance As FamilyInstance
    Private ReadOnly m_offsets As New Dictionary(Of AnalyticalElementSelector, XYZ)

    Friend Sub New(instance As FamilyInstance)
      m_instance = instance
      For Each bip In {BuiltInParameter.RELEASE_ROTATION_TYPE_I, BuiltInParameter.RELEASE_ROTATION_TYPE_J,
                       BuiltInParameter.RELEASE_ROTATION_X_START, BuiltInParameter.RELEASE_ROTATION_Y_START, BuiltInParameter.RELEASE_ROTATION_Z_START,
                       BuiltInParameter.RELEASE_ROTATION_X_END, BuiltInParameter.RELEASE_ROTATION_Y_END, BuiltInParameter.RELEASE_ROTATION_Z_END}
        AddBuiltIn(bip, bip.ToString(), StorageType.Integer, 0, ParameterType.Integer)
      Next
    End Sub

    ''' <summary>
    ''' This property is fixed at True, and CanHaveRigidLinks is fixed at False, whatever the member
    ''' is.
    ''' </summary>
    Public ReadOnly Property IsSingleCurve As Boolean = True

    Public Function GetCurve() As Curve
      Return m_instance.PlacedCurve()
    End Function

    Public Function GetCurves(type As AnalyticalCurveType) As IList(Of Curve)
      Return New List(Of Curve) From {GetCurve()}
    End Function

    Public Function GetOffset(selector As AnalyticalElementSelector) As XYZ
      If m_offsets.ContainsKey(selector) Then Return m_offsets(selector)
      Return New XYZ(0, 0, 0)
    End Function

    Public Sub SetOffset(selector As AnalyticalElementSelector, offset As XYZ)
      m_offsets(selector) = offset
    End Sub

    Public Function CanHaveRigidLinks() As Boolean
      Return False
    End Function

    Public Function GetRigidLink(selector As AnalyticalModelSelector) As Curve
      ' This stub always gives Nothing, for any selector.
      Return Nothing
    End Function
  End Class

End Namespace

Namespace Autodesk.Revit.Creation

  Public Class Application
    ' A line of zero length is refused.
    Public Function NewLineBound(start As XYZ, [end] As XYZ) As Line
      If ([end] - start).GetLength() < 0.000001 Then Throw New ArgumentException("The line is too short.")
      Return New Line(start, [end])
    End Function

    Public Function NewArc(start As XYZ, [end] As XYZ, pointOnArc As XYZ) As Arc
      Return New Arc(start, [end], pointOnArc)
    End Function

    Public Function NewCategorySet() As CategorySet
      Return New CategorySet()
    End Function

    Public Function NewInstanceBinding(categories As CategorySet) As InstanceBinding
      Dim binding As New InstanceBinding()
      binding.Categories.AddRange(categories.Items)
      Return binding
    End Function
  End Class

  Public Class Document
    Private ReadOnly m_document As DB.Document

    Friend Sub New(document As DB.Document)
      m_document = document
    End Sub

    Public Function NewLevel(elevation As Double) As Level
      Return DirectCast(m_document.AddElement(New Level With {.Elevation = elevation, .Category = m_document.Settings.Categories(BuiltInCategory.OST_Levels)}), Level)
    End Function

    Public Function NewGrid(curve As Curve) As Grid
      Return DirectCast(m_document.AddElement(New Grid With {.Curve = curve, .Category = m_document.Settings.Categories(BuiltInCategory.OST_Grids)}), Grid)
    End Function

    Public Function NewFamilyInstance(curve As Curve, symbol As FamilySymbol, level As Level, type As DB.Structure.StructuralType) As FamilyInstance
      Return DirectCast(m_document.AddElement(New FamilyInstance(symbol, level, type, New LocationCurve With {.Curve = curve})), FamilyInstance)
    End Function

    Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, type As DB.Structure.StructuralType) As FamilyInstance
      Return DirectCast(m_document.AddElement(New FamilyInstance(symbol, level, type, New LocationPoint With {.Point = location})), FamilyInstance)
    End Function
  End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

  Public Class Application
    Private m_libraryPaths As IDictionary(Of String, String) = New Dictionary(Of String, String)

    Public ReadOnly Property Create As New Autodesk.Revit.Creation.Application()
    Public Property SharedParametersFilename As String

    Public Function NewProjectDocument(templateFileName As String) As Document
      ' The template file name is ignored, and the document starts empty apart from the categories
      ' set up by the stub.
      Return New Document()
    End Function

    Public Function GetLibraryPaths() As IDictionary(Of String, String)
      Return m_libraryPaths
    End Function

    Public Sub SetLibraryPaths(paths As IDictionary(Of String, String))
      m_libraryPaths = paths
    End Sub

    ' Nothing when the file setting is empty or names no file.
    Public Function OpenSharedParameterFile() As DefinitionFile
      If String.IsNullOrEmpty(SharedParametersFilename) OrElse Not File.Exists(SharedParametersFilename) Then Return Nothing
      Return New DefinitionFile(SharedParametersFilename)
    End Function
  End Class

End Namespace

Namespace Autodesk.Revit.UI

  Public Class UIDocument
    Public ReadOnly Property Document As Document

    Public Sub New(document As Document)
      Me.Document = document
    End Sub
  End Class

  Public Class UIApplication
    Public ReadOnly Property Application As Autodesk.Revit.ApplicationServices.Application
    Public Property ActiveUIDocument As UIDocument

    Public Sub New(app As Autodesk.Revit.ApplicationServices.Application)
      Application = app
    End Sub
  End Class

End Namespace
