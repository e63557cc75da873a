' Stand-in for the Revit API (Autodesk.Revit.DB), not Revit: only the part that the library calls,
' plus the few set-up members that the example and the tests use to build a model.
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.DB

  Public Enum BuiltInCategory
    OST_StructuralFraming = -2001320
    OST_StructuralColumns = -2001330
    OST_Grids = -2000220
    OST_Levels = -2000240
    OST_ProjectBasePoint = -2001271
  End Enum

  Public Enum BuiltInParameter
    INVALID = -1
    BASEPOINT_EASTWEST_PARAM
    BASEPOINT_NORTHSOUTH_PARAM
    BASEPOINT_ELEVATION_PARAM
    ALL_MODEL_DESCRIPTION
    ALL_MODEL_TYPE_COMMENTS
    DOOR_NUMBER
    DOOR_FRAME_TYPE
    STRUCTURAL_BEND_DIR_ANGLE
    RELEASE_ROTATION_TYPE_I
    RELEASE_ROTATION_TYPE_J
    RELEASE_ROTATION_X_START
    RELEASE_ROTATION_Y_START
    RELEASE_ROTATION_Z_START
    RELEASE_ROTATION_X_END
    RELEASE_ROTATION_Y_END
    RELEASE_ROTATION_Z_END
    INSTANCE_REFERENCE_LEVEL_PARAM
    STRUCTURAL_BEAM_END0_ELEVATION
    STRUCTURAL_BEAM_END1_ELEVATION
    FAMILY_BASE_LEVEL_PARAM
    FAMILY_TOP_LEVEL_PARAM
    FAMILY_BASE_LEVEL_OFFSET_PARAM
    FAMILY_TOP_LEVEL_OFFSET_PARAM
    STRUCTURAL_COLUMN_TOP_ELEVATION
    SLANTED_COLUMN_TYPE_PARAM
    STRUCTURAL_MATERIAL_PARAM
  End Enum

  Public Enum BuiltInParameterGroup
    INVALID
    PG_MATERIALS
    PG_GEOMETRY
  End Enum

  Public Enum ParameterType
    Invalid
    Text
    Number
    Length
    Angle
    [Integer]
    Material
  End Enum

  Public Enum StorageType
    None
    [Integer]
    [Double]
    [String]
    ElementId
  End Enum

  Public Class XYZ
    Public ReadOnly Property X As Double
    Public ReadOnly Property Y As Double
    Public ReadOnly Property Z As Double

    Public Sub New(x As Double, y As Double, z As Double)
      Me.X = x : Me.Y = y : Me.Z = z
    End Sub

    Public Function Add(p As XYZ) As XYZ
      Return New XYZ(X + p.X, Y + p.Y, Z + p.Z)
    End Function

    Public Function Subtract(p As XYZ) As XYZ
      Return New XYZ(X - p.X, Y - p.Y, Z - p.Z)
    End Function

    Public Function Multiply(d As Double) As XYZ
      Return New XYZ(X * d, Y * d, Z * d)
    End Function

    Public Function DotProduct(p As XYZ) As Double
      Return X * p.X + Y * p.Y + Z * p.Z
    End Function

    Public Function CrossProduct(p As XYZ) As XYZ
      Return New XYZ(Y * p.Z - Z * p.Y, Z * p.X - X * p.Z, X * p.Y - Y * p.X)
    End Function

    Public Function GetLength() As Double
      Return Math.Sqrt(DotProduct(Me))
    End Function

    Public Function Normalize() As XYZ
      Return Multiply(1 / GetLength())
    End Function

    Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
      Return a.Add(b)
    End Operator

    Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
      Return a.Subtract(b)
    End Operator

    Public Shared Operator *(a As XYZ, d As Double) As XYZ
      Return a.Multiply(d)
    End Operator
  End Class

  Public Class UV
    Public ReadOnly Property U As Double
    Public ReadOnly Property V As Double

    Public Sub New(u As Double, v As Double)
      Me.U = u : Me.V = v
    End Sub
  End Class

  Public Class ElementId
    Public ReadOnly Property IntegerValue As Integer

    Public Sub New(id As Integer)
      IntegerValue = id
    End Sub

    Public Shared ReadOnly Property InvalidElementId As New ElementId(-1)

    Public Overrides Function Equals(obj As Object) As Boolean
      Return TypeOf obj Is ElementId AndAlso DirectCast(obj, ElementId).IntegerValue = IntegerValue
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return IntegerValue
    End Function

    Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
      Return Object.Equals(a, b)
    End Operator

    Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
      Return Not Object.Equals(a, b)
    End Operator
  End Class

  Public Class Options
  End Class

  ' ---------------------------------------------------------------- parameters

  Public Class Definition
    Public Property Name As String
    Public Property ParameterGroup As BuiltInParameterGroup
    Public Property ParameterType As ParameterType
  End Class

  Public Class InternalDefinition
    Inherits Definition
  End Class

  Public Class ExternalDefinition
    Inherits Definition
    Public Property GUID As Guid
    Public Property Visible As Boolean
  End Class

  Public Class Parameter
    Private m_value As Object

    Public ReadOnly Property Definition As Definition
    Public ReadOnly Property StorageType As StorageType
    Public Property IsReadOnly As Boolean
    Friend Property BuiltIn As BuiltInParameter = BuiltInParameter.INVALID

    Public Sub New(definition As Definition, storage As StorageType, Optional value As Object = Nothing)
      Me.Definition = definition
      StorageType = storage
      m_value = value
    End Sub

    Public Function AsDouble() As Double
      If StorageType = StorageType.Double AndAlso m_value IsNot Nothing Then Return CDbl(m_value)
      Return 0
    End Function

    Public Function AsInteger() As Integer
      If StorageType = StorageType.Integer AndAlso m_value IsNot Nothing Then Return CInt(m_value)
      Return 0
    End Function

    Public Function AsString() As String
      If StorageType = StorageType.String Then Return CStr(m_value)
      Return Nothing
    End Function

    Public Function AsElementId() As ElementId
      If StorageType = StorageType.ElementId AndAlso m_value IsNot Nothing Then Return DirectCast(m_value, ElementId)
      Return ElementId.InvalidElementId
    End Function

    Private Function Store(storage As StorageType, value As Object) As Boolean
      If IsReadOnly OrElse storage <> StorageType Then Return False
      m_value = value
      Return True
    End Function

    Public Function [Set](value As Double) As Boolean
      Return Store(StorageType.Double, value)
    End Function

    Public Function [Set](value As Integer) As Boolean
      Return Store(StorageType.Integer, value)
    End Function

    Public Function [Set](value As String) As Boolean
      Return Store(StorageType.String, value)
    End Function

    Public Function [Set](value As ElementId) As Boolean
      Return Store(StorageType.ElementId, value)
    End Function
  End Class

  Public Class ParameterSet
    Implements IEnumerable

    Private ReadOnly m_list As List(Of Parameter)

    Friend Sub New(list As List(Of Parameter))
      m_list = list
    End Sub

    Public Function ForwardIterator() As ParameterSetIterator
      Return New ParameterSetIterator(m_list)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return ForwardIterator()
    End Function
  End Class

  Public Class ParameterSetIterator
    Implements IEnumerator

    Private ReadOnly m_list As List(Of Parameter)
    Private m_index As Integer = -1

    Friend Sub New(list As List(Of Parameter))
      m_list = list
    End Sub

    Public ReadOnly Property Current As Object Implements IEnumerator.Current
      Get
        Return m_list(m_index)
      End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
      m_index += 1
      Return m_index < m_list.Count
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
      m_index = -1
    End Sub
  End Class

  ' ---------------------------------------------------------------- elements

  Public Class Category
    Public ReadOnly Property Id As ElementId
    Public ReadOnly Property Name As String
    Public Property Material As Material

    Friend Sub New(id As BuiltInCategory, name As String)
      Me.Id = New ElementId(id)
      Me.Name = name
    End Sub
  End Class

  Public Class Categories
    Private ReadOnly m_map As New Dictionary(Of BuiltInCategory, Category)

    Friend Sub New()
      m_map(BuiltInCategory.OST_StructuralFraming) = New Category(BuiltInCategory.OST_StructuralFraming, "Structural Framing")
      m_map(BuiltInCategory.OST_StructuralColumns) = New Category(BuiltInCategory.OST_StructuralColumns, "Structural Columns")
      m_map(BuiltInCategory.OST_Grids) = New Category(BuiltInCategory.OST_Grids, "Grids")
      m_map(BuiltInCategory.OST_Levels) = New Category(BuiltInCategory.OST_Levels, "Levels")
      m_map(BuiltInCategory.OST_ProjectBasePoint) = New Category(BuiltInCategory.OST_ProjectBasePoint, "Project Base Point")
    End Sub

    Default Public ReadOnly Property Item(cat As BuiltInCategory) As Category
      Get
        ' Only five categories exist in this stub, so any other BuiltInCategory raises
        ' KeyNotFoundException, whereas Revit returns a category for any built-in category.
        Return m_map(cat)
      End Get
    End Property

    Friend Function FindByName(name As String) As Category
      Return m_map.Values.FirstOrDefault(Function(c) c.Name = name)
    End Function
  End Class

  Public Class Settings
    Public ReadOnly Property Categories As New Categories()
  End Class

  Public Class Element
    Friend ReadOnly m_parameters As New List(Of Parameter)

    Public Property Id As ElementId = ElementId.InvalidElementId
    Public Property UniqueId As String = Guid.NewGuid().ToString()
    Public Overridable Property Name As String
    Public Overridable Property Category As Category
    Public Overridable ReadOnly Property Location As Location
    Public Property Document As Document

    Public ReadOnly Property Parameter(bip As BuiltInParameter) As DB.Parameter
      Get
        Return m_parameters.FirstOrDefault(Function(p) p.BuiltIn = bip)
      End Get
    End Property

    Public ReadOnly Property Parameter(uid As Guid) As DB.Parameter
      Get
        Return m_parameters.FirstOrDefault(Function(p) TypeOf p.Definition Is ExternalDefinition AndAlso DirectCast(p.Definition, ExternalDefinition).GUID = uid)
      End Get
    End Property

    Public ReadOnly Property Parameter(name As String) As DB.Parameter
      Get
        Return m_parameters.FirstOrDefault(Function(p) p.Definition.Name = name)
      End Get
    End Property

    Public ReadOnly Property Parameters As ParameterSet
      Get
        Return New ParameterSet(m_parameters)
      End Get
    End Property

    ' Set-up helper of the stand-in: adds a built-in parameter to this element.
    Friend Function AddBuiltIn(bip As BuiltInParameter, name As String, storage As StorageType, Optional value As Object = Nothing, Optional type As ParameterType = ParameterType.Number, Optional group As BuiltInParameterGroup = BuiltInParameterGroup.INVALID) As DB.Parameter
      Dim p As New DB.Parameter(New InternalDefinition With {.Name = name, .ParameterType = type, .ParameterGroup = group}, storage, value)
      p.BuiltIn = bip
      m_parameters.Add(p)
      Return p
    End Function
  End Class

  Public Class ElementType
    Inherits Element
  End Class

  Public Class Material
    Inherits Element

    Public Shared Function Create(document As Document, name As String) As ElementId
      Return document.AddElement(New Material With {.Name = name}).Id
    End Function
  End Class

  Public Class Level
    Inherits Element
    Public Property Elevation As Double
  End Class

  Public Class Grid
    Inherits Element
    Public Property Curve As Curve
  End Class

  Public Class BasePoint
    Inherits Element
  End Class

  Public Class ElementSet
    Implements IEnumerable

    Private ReadOnly m_list As New List(Of Element)

    Public Function Insert(e As Element) As Boolean
      ' Every call adds the element and returns True, so duplicates are kept. Revit's ElementSet
      ' returns False for an element it already holds.
      m_list.Add(e)
      Return True
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return m_list.GetEnumerator()
    End Function
  End Class

  ' ---------------------------------------------------------------- geometry

  Public MustInherit Class Curve
    Protected m_ends(1) As XYZ

    Public ReadOnly Property EndPoint(index As Integer) As XYZ
      Get
        Return m_ends(index)
      End Get
    End Property

    Public MustOverride Function Tessellate() As IList(Of XYZ)
  End Class

  Public Class Line
    Inherits Curve

    Friend Sub New(p0 As XYZ, p1 As XYZ)
      m_ends(0) = p0 : m_ends(1) = p1
    End Sub

    Public Overrides Function Tessellate() As IList(Of XYZ)
      Return New List(Of XYZ) From {m_ends(0), m_ends(1)}
    End Function
  End Class

  ' An arc through three points: its plane has the unit axes m_u (towards the start) and m_v.
  Public Class Arc
    Inherits Curve

    Private Const Segments As Integer = 16
    Private ReadOnly m_u As XYZ
    Private ReadOnly m_v As XYZ
    Private ReadOnly m_sweep As Double

    Public ReadOnly Property Center As XYZ
    Public ReadOnly Property Radius As Double

    Friend Sub New(pStart As XYZ, pEnd As XYZ, pOnArc As XYZ)
      m_ends(0) = pStart : m_ends(1) = pEnd
      Dim a As XYZ = pOnArc - pStart
      Dim b As XYZ = pEnd - pStart
      Dim n As XYZ = a.CrossProduct(b)
      If n.GetLength < 0.000000001 Then Throw New ArgumentException("The three points are on one line.")
      ' Circumcentre of the triangle pStart, pOnArc, pEnd.
      Dim c As XYZ = (n.CrossProduct(a) * b.DotProduct(b) + b.CrossProduct(n) * a.DotProduct(a)) * (1 / (2 * n.DotProduct(n)))
      Center = pStart + c
      Radius = c.GetLength
      m_u = (pStart - Center).Normalize()
      m_v = n.Normalize().CrossProduct(m_u)
      m_sweep = AngleOf(pEnd)
    End Sub

    Private Function AngleOf(p As XYZ) As Double
      Dim d As XYZ = p - Center
      Dim angle As Double = Math.Atan2(d.DotProduct(m_v), d.DotProduct(m_u))
      If angle < 0 Then angle += 2 * Math.PI
      Return angle
    End Function

    Public Overrides Function Tessellate() As IList(Of XYZ)
      Dim points As New List(Of XYZ)
      ' Arcs are always split into a fixed 16 segments, giving 17 points, whereas Revit chooses
      ' the number of points from the arc's size.
      For i As Integer = 0 To Segments
        Dim t As Double = m_sweep * i / Segments
        points.Add(Center + m_u * (Radius * Math.Cos(t)) + m_v * (Radius * Math.Sin(t)))
      Next
      Return points
    End Function
  End Class

  Public Class Location
  End Class

  Public Class LocationPoint
    Inherits Location
    Public Property Point As XYZ
    ''' <summary>
    ''' In this stub Rotation can be set, and Rotate adds to it, whereas in Revit Rotation is
    ''' read-only.
    ''' </summary>
    Public Property Rotation As Double

    ' Turns the element in plan about the axis line, which must be vertical: the point moves
    ' about the line unless it lies on it. Any other axis is refused.
    Public Function Rotate(axis As Line, angle As Double) As Boolean
      Dim a As XYZ = axis.EndPoint(0)
      Dim d As XYZ = axis.EndPoint(1) - a
      If Math.Abs(d.X) > 0.000001 OrElse Math.Abs(d.Y) > 0.000001 Then Return False
      Dim x As Double = Point.X - a.X, y As Double = Point.Y - a.Y
      Point = New XYZ(a.X + x * Math.Cos(angle) - y * Math.Sin(angle), a.Y + x * Math.Sin(angle) + y * Math.Cos(angle), Point.Z)
      Rotation += angle
      Return True
    End Function
  End Class

  Public Class LocationCurve
    Inherits Location
    Public Property Curve As Curve
  End Class

  ' ---------------------------------------------------------------- filters

  Public MustInherit Class ElementFilter
    Public MustOverride Function PassesElement(e As Element) As Boolean
  End Class

  Public Class ElementCategoryFilter
    Inherits ElementFilter
    Private ReadOnly m_category As BuiltInCategory

    Public Sub New(category As BuiltInCategory)
      m_category = category
    End Sub

    Public Overrides Function PassesElement(e As Element) As Boolean
      Return e.Category IsNot Nothing AndAlso e.Category.Id.IntegerValue = m_category
    End Function
  End Class

  Public Class LogicalOrFilter
    Inherits ElementFilter
    Private ReadOnly m_filters() As ElementFilter

    Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
      m_filters = {filter1, filter2}
    End Sub

    Public Overrides Function PassesElement(e As Element) As Boolean
      Return m_filters.Any(Function(f) f.PassesElement(e))
    End Function
  End Class

  Public Class FilteredElementCollector
    Implements IEnumerable(Of Element)

    Private m_elements As IEnumerable(Of Element)

    Public Sub New(document As Document)
      ' The collector starts with every element of the document. Enumerating it here with no
      ' filter applied returns them all, whereas Revit throws when a collector without a filter is
      ' iterated.
      m_elements = document.Elements
    End Sub

    Public Function OfClass(type As Type) As FilteredElementCollector
      m_elements = m_elements.Where(Function(e) type.IsInstanceOfType(e)).ToList()
      Return Me
    End Function

    Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
      m_elements = m_elements.Where(Function(e) filter.PassesElement(e)).ToList()
      Return Me
    End Function

    Public Function ToElements() As IList(Of Element)
      Return m_elements.ToList()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
      Return m_elements.ToList().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
  End Class

End Namespace
