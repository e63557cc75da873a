' Stand-in for the Revit API (Autodesk.Revit.DB), not Revit: the document, its families and
' instances, and shared parameters with their bindings.
'
' A family file (.rfa) is, for the stand-in, a text file: the family is named after the file, and
' each line is either "Category=<category name>" or "Type=<type name>;<parameter>=<number>;...".
' A shared parameter file holds one line a group, "GROUP<tab><name>", and one line a definition,
' "PARAM<tab><guid><tab><name><tab><group><tab><visible>".
Imports System.IO
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.DB

  Public Class Document
    Private m_nextId As Integer = 1000
    Friend ReadOnly Elements As New List(Of Element)
    Friend ReadOnly Bindings As New List(Of KeyValuePair(Of Definition, ElementBinding))

    Public ReadOnly Property Settings As New Settings()
    Public ReadOnly Property Create As Autodesk.Revit.Creation.Document
    Public ReadOnly Property ParameterBindings As BindingMap

    Friend Sub New()
      Create = New Autodesk.Revit.Creation.Document(Me)
      ParameterBindings = New BindingMap(Me)
      Dim basePoint As New BasePoint With {.Category = Settings.Categories(BuiltInCategory.OST_ProjectBasePoint)}
      basePoint.AddBuiltIn(BuiltInParameter.BASEPOINT_EASTWEST_PARAM, "E/W", StorageType.Double, 0.0)
      basePoint.AddBuiltIn(BuiltInParameter.BASEPOINT_NORTHSOUTH_PARAM, "N/S", StorageType.Double, 0.0)
      basePoint.AddBuiltIn(BuiltInParameter.BASEPOINT_ELEVATION_PARAM, "Elev", StorageType.Double, 0.0)
      AddElement(basePoint)
    End Sub

    Public ReadOnly Property Element(id As ElementId) As Element
      Get
        Return Elements.FirstOrDefault(Function(e) e.Id = id)
      End Get
    End Property

    Public ReadOnly Property Element(uniqueId As String) As Element
      Get
        Return Elements.FirstOrDefault(Function(e) e.UniqueId = uniqueId)
      End Get
    End Property

    ' Gives the element its id, and the shared parameters bound to its category.
    Friend Function AddElement(e As Element) As Element
      m_nextId += 1
      e.Id = New ElementId(m_nextId)
      e.Document = Me
      Elements.Add(e)
      For Each binding In Bindings
        Bind(e, binding.Key, binding.Value)
      Next
      Return e
    End Function

    Friend Shared Sub Bind(e As Element, def As Definition, binding As ElementBinding)
      If e.Category Is Nothing OrElse TypeOf e Is ElementType OrElse TypeOf e Is Family Then Return
      If Not binding.Categories.Contains(e.Category) Then Return
      If e.m_parameters.Any(Function(p) SameDefinition(p.Definition, def)) Then Return
      ' Every bound parameter is given String storage whatever the definition's ParameterType,
      ' whereas in Revit a shared parameter's storage follows its type, so a Length parameter
      ' holds a Double.
      e.m_parameters.Add(New Parameter(def, StorageType.String))
    End Sub

    ' Shared definitions are the same when their GUIDs are, wherever they were read from.
    Friend Shared Function SameDefinition(a As Definition, b As Definition) As Boolean
      Return a Is b OrElse (TypeOf a Is ExternalDefinition AndAlso TypeOf b Is ExternalDefinition AndAlso DirectCast(a, ExternalDefinition).GUID = DirectCast(b, ExternalDefinition).GUID)
    End Function

    ' A family is named after its file; the path may use either separator.
    Private Shared Function FamilyNameOf(fileName As String) As String
      Return Path.GetFileNameWithoutExtension(fileName.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Public Function LoadFamily(fileName As String, ByRef family As Family) As Boolean
      Dim familyName As String = FamilyNameOf(fileName)
      If Elements.OfType(Of Family)().Any(Function(f) f.Name = familyName) OrElse Not File.Exists(fileName) Then Return False
      family = ReadFamily(fileName, Nothing, Nothing)
      Return True
    End Function

    Public Function LoadFamilySymbol(fileName As String, name As String, ByRef symbol As FamilySymbol) As Boolean
      Return LoadFamilySymbol(fileName, name, Nothing, symbol)
    End Function

    Public Function LoadFamilySymbol(fileName As String, name As String, options As IFamilyLoadOptions, ByRef symbol As FamilySymbol) As Boolean
      If Not File.Exists(fileName) Then Return False
      Dim familyName As String = FamilyNameOf(fileName)
      Dim family As Family = Elements.OfType(Of Family)().FirstOrDefault(Function(f) f.Name = familyName)
      Dim existing As FamilySymbol = Nothing
      If family IsNot Nothing Then existing = family.Symbols.Cast(Of FamilySymbol)().FirstOrDefault(Function(s) s.Name = name)
      Dim overwrite As Boolean = False
      If existing IsNot Nothing Then
        ' A type already loaded comes again only when the load options ask for it.
        If options Is Nothing OrElse Not options.OnFamilyFound(False, overwrite) Then Return False
      End If
      Dim loaded As Family = ReadFamily(fileName, name, family)
      If loaded Is Nothing Then Return False
      symbol = loaded.Symbols.Cast(Of FamilySymbol)().Last(Function(s) s.Name = name)
      If existing IsNot Nothing AndAlso overwrite Then
        For Each p As Parameter In symbol.m_parameters
          existing.Parameter(p.Definition.Name).Set(p.AsDouble())
        Next
      End If
      If existing IsNot Nothing Then
        loaded.RemoveSymbol(symbol)
        Elements.Remove(symbol)
        symbol = existing
      End If
      Return True
    End Function

    ' Reads a family file; with typeName, only that type (Nothing when the file lacks it). The
    ' types are added to family, or to a new family when that is Nothing.
    Private Function ReadFamily(fileName As String, typeName As String, family As Family) As Family
      Dim category As Category = Nothing
      Dim types As New List(Of String())
      For Each line As String In File.ReadAllLines(fileName)
        If line.StartsWith("Category=") Then category = Settings.Categories.FindByName(line.Substring(9).Trim())
        If line.StartsWith("Type=") Then types.Add(line.Substring(5).Split(";"c))
      Next
      If typeName IsNot Nothing Then types = types.Where(Function(t) t(0).Trim() = typeName).ToList()
      If types.Count = 0 AndAlso typeName IsNot Nothing Then Return Nothing
      If family Is Nothing Then
        family = New Family With {.Name = FamilyNameOf(fileName), .FamilyCategory = category}
        AddElement(family)
      End If
      For Each fields As String() In types
        Dim symbol As New FamilySymbol With {.Name = fields(0).Trim()}
        For Each field As String In fields.Skip(1)
          Dim pair As String() = field.Split("="c)
          symbol.AddBuiltIn(BuiltInParameter.INVALID, pair(0).Trim(), StorageType.Double, Double.Parse(pair(1), Globalization.CultureInfo.InvariantCulture), ParameterType.Length, BuiltInParameterGroup.PG_GEOMETRY)
        Next
        family.AddSymbol(symbol)
      Next
      Return family
    End Function
  End Class

  Public Interface IFamilyLoadOptions
    Function OnFamilyFound(familyInUse As Boolean, ByRef overwriteParameterValues As Boolean) As Boolean
  End Interface

  Public Class Family
    Inherits Element
    Private ReadOnly m_symbols As New List(Of FamilySymbol)
    Friend Property FamilyCategory As Category

    Public ReadOnly Property Symbols As IEnumerable
      Get
        Return m_symbols.ToList()
      End Get
    End Property

    Friend Sub AddSymbol(symbol As FamilySymbol)
      symbol.Family = Me
      symbol.Category = FamilyCategory
      m_symbols.Add(symbol)
      Document.AddElement(symbol)
    End Sub

    Friend Sub RemoveSymbol(symbol As FamilySymbol)
      m_symbols.Remove(symbol)
    End Sub
  End Class

  Public Class FamilySymbol
    Inherits ElementType
    Public Property Family As Family

    ''' <summary>
    ''' There is no check that the name is free, so a second type of the same name is made; Revit's
    ''' Duplicate throws an ArgumentException when the name is already in use.
    ''' </summary>
    Public Function Duplicate(name As String) As ElementType
      Dim copy As New FamilySymbol With {.Name = name}
      For Each p As Parameter In m_parameters
        copy.AddBuiltIn(p.BuiltIn, p.Definition.Name, p.StorageType, p.AsDouble(), p.Definition.ParameterType, p.Definition.ParameterGroup)
      Next
      Family.AddSymbol(copy)
      Return copy
    End Function
  End Class

  Public Class FamilyInstance
    Inherits Element
    Private ReadOnly m_location As Location
    Private ReadOnly m_model As AnalyticalModel

    Public ReadOnly Property Symbol As FamilySymbol
    Public ReadOnly Property StructuralType As StructuralType
    Public ReadOnly Property IsSlantedColumn As Boolean

    Friend Sub New(symbol As FamilySymbol, level As Level, type As StructuralType, location As Location)
      Me.Symbol = symbol
      StructuralType = type
      Category = symbol.Category
      m_location = location
      Name = symbol.Name
      Dim materialName As String = "Structural Material"
      If type = StructuralType.Column Then
        materialName = "Column Material"
        IsSlantedColumn = TypeOf location Is LocationCurve AndAlso Not IsVerticalCurve(DirectCast(location, LocationCurve).Curve)
        AddBuiltIn(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, "Base Level", StorageType.ElementId, level.Id)
        AddBuiltIn(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, "Top Level", StorageType.ElementId, level.Id)
        AddBuiltIn(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, "Base Offset", StorageType.Double, 0.0, ParameterType.Length)
        AddBuiltIn(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, "Top Offset", StorageType.Double, 0.0, ParameterType.Length)
        AddBuiltIn(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, "Column Style", StorageType.Integer, If(IsSlantedColumn, 2, 0), ParameterType.Integer)
        If IsSlantedColumn Then AddBuiltIn(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, "Cross-Section Rotation", StorageType.Double, 0.0, ParameterType.Angle)
      ElseIf type <> StructuralType.NonStructural Then
        materialName = "Beam Material"
        AddBuiltIn(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, "Reference Level", StorageType.ElementId, level.Id)
        AddBuiltIn(BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION, "Start Level Offset", StorageType.Double, 0.0, ParameterType.Length)
        AddBuiltIn(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION, "End Level Offset", StorageType.Double, 0.0, ParameterType.Length)
        AddBuiltIn(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, "Cross-Section Rotation", StorageType.Double, 0.0, ParameterType.Angle)
      End If
      AddBuiltIn(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, materialName, StorageType.ElementId, ElementId.InvalidElementId, ParameterType.Material, BuiltInParameterGroup.PG_MATERIALS)
      ' A non-structural instance has no analytical model.
      If type <> StructuralType.NonStructural Then m_model = New AnalyticalModel(Me)
    End Sub

    Friend Shared Function IsVerticalCurve(curve As Curve) As Boolean
      Return TypeOf curve Is Line AndAlso Math.Abs(curve.EndPoint(0).X - curve.EndPoint(1).X) < 0.000001 AndAlso Math.Abs(curve.EndPoint(0).Y - curve.EndPoint(1).Y) < 0.000001
    End Function

    Public Overrides ReadOnly Property Location As Location
      Get
        Return m_location
      End Get
    End Property

    Public Function GetAnalyticalModel() As AnalyticalModel
      Return m_model
    End Function

    ' The member as placed: the curve, or for a column placed by a point, its base and top where
    ' its levels and offsets put them.
    Friend Function PlacedCurve() As Curve
      If TypeOf m_location Is LocationCurve Then Return DirectCast(m_location, LocationCurve).Curve
      Dim point As XYZ = DirectCast(m_location, LocationPoint).Point
      Dim baseLevel As Level = DirectCast(Document.Element(Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM).AsElementId()), Level)
      Dim topLevel As Level = DirectCast(Document.Element(Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM).AsElementId()), Level)
      Dim zBase As Double = baseLevel.Elevation + Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM).AsDouble()
      Dim zTop As Double = topLevel.Elevation + Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM).AsDouble()
      Return New Line(New XYZ(point.X, point.Y, zBase), New XYZ(point.X, point.Y, zTop))
    End Function
  End Class

  ' ---------------------------------------------------------------- shared parameters

  Public Class DefinitionFile
    Friend ReadOnly Property FileName As String
    Public ReadOnly Property Groups As DefinitionGroups

    Friend Sub New(fileName As String)
      Me.FileName = fileName
      Groups = New DefinitionGroups(Me)
      For Each line As String In File.ReadAllLines(fileName)
        Dim fields As String() = line.Split(ControlChars.Tab)
        If fields(0) = "GROUP" Then Groups.Add(fields(1))
        If fields(0) = "PARAM" Then
          ' Every definition read back is typed Text whatever type it was created with, while
          ' Revit keeps each shared parameter's data type in the file and restores it.
          Groups.Item(fields(3)).Definitions.Add(New ExternalDefinition With {.GUID = New Guid(fields(1)), .Name = fields(2), .ParameterType = ParameterType.Text, .Visible = Boolean.Parse(fields(4))})
        End If
      Next
    End Sub

    Friend Sub Append(line As String)
      File.AppendAllText(FileName, line & Environment.NewLine)
    End Sub
  End Class

  Public Class DefinitionGroups
    Private ReadOnly m_file As DefinitionFile
    Private ReadOnly m_groups As New List(Of DefinitionGroup)

    Friend Sub New(file As DefinitionFile)
      m_file = file
    End Sub

    Default Public ReadOnly Property Item(name As String) As DefinitionGroup
      Get
        Return m_groups.FirstOrDefault(Function(g) g.Name = name)
      End Get
    End Property

    Friend Function Add(name As String) As DefinitionGroup
      Dim group As New DefinitionGroup(name, m_file)
      m_groups.Add(group)
      Return group
    End Function

    Public Function Create(name As String) As DefinitionGroup
      m_file.Append("GROUP" & ControlChars.Tab & name)
      Return Add(name)
    End Function
  End Class

  Public Class DefinitionGroup
    Public ReadOnly Property Name As String
    Public ReadOnly Property Definitions As Definitions

    Friend Sub New(name As String, file As DefinitionFile)
      Me.Name = name
      Definitions = New Definitions(Me, file)
    End Sub
  End Class

  Public Class Definitions
    Private ReadOnly m_group As DefinitionGroup
    Private ReadOnly m_file As DefinitionFile
    Private ReadOnly m_list As New List(Of Definition)

    Friend Sub New(group As DefinitionGroup, file As DefinitionFile)
      m_group = group
      m_file = file
    End Sub

    Default Public ReadOnly Property Item(name As String) As Definition
      Get
        Return m_list.FirstOrDefault(Function(d) d.Name = name)
      End Get
    End Property

    Friend Sub Add(def As Definition)
      m_list.Add(def)
    End Sub

    Public Function Create(name As String, type As ParameterType, visible As Boolean, ByRef guid As Guid) As Definition
      Dim def As New ExternalDefinition With {.GUID = guid, .Name = name, .ParameterType = type, .Visible = visible}
      m_file.Append(String.Join(ControlChars.Tab, "PARAM", def.GUID.ToString(), name, m_group.Name, visible.ToString()))
      m_list.Add(def)
      Return def
    End Function
  End Class

  Public Class CategorySet
    Friend ReadOnly Items As New List(Of Category)

    Public Function Insert(category As Category) As Boolean
      If Items.Contains(category) Then Return False
      Items.Add(category)
      Return True
    End Function
  End Class

  Public Class ElementBinding
    Public ReadOnly Property Categories As New List(Of Category)
  End Class

  Public Class InstanceBinding
    Inherits ElementBinding
  End Class

  Public Class BindingMap
    Private ReadOnly m_document As Document

    Friend Sub New(document As Document)
      m_document = document
    End Sub

    ' Binds the definition: every element of the bound categories, present and later, gets it.
    Public Function Insert(key As Definition, binding As ElementBinding) As Boolean
      If m_document.Bindings.Any(Function(b) Document.SameDefinition(b.Key, key)) Then Return False
      m_document.Bindings.Add(New KeyValuePair(Of Definition, ElementBinding)(key, binding))
      For Each e As Element In m_document.Elements
        Document.Bind(e, key, binding)
      Next
      Return True
    End Function
  End Class

End Namespace
