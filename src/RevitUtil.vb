Imports System.Data.SQLite
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure


''' <summary>
''' Every member is Shared or a constant, so the class is used without creating an instance.
''' </summary>
Public Class RevitUtil

  ''' <summary>
  ''' Orders doubles with a tolerance band: values that DotNetHelpers.Utils.IsApproxEqual accepts as
  ''' equal within tol compare as 0, and all others compare numerically. A sorted collection built
  ''' with this comparer therefore treats two elevations closer than tol as the same key.
  ''' </summary>
  Private Class ElevationComparerHelper
    Implements IComparer(Of Double)

    Private Const tol As Double = 0.0032808399

    Public Function Compare(ByVal x As Double, ByVal y As Double) As Integer Implements IComparer(Of Double).Compare
      ' The tolerance test runs before the ordering tests, so two nearly equal values give 0 even
      ' when x is strictly below y.
      If DotNetHelpers.Utils.IsApproxEqual(x, y, tol) Then
        Return 0
      ElseIf x < y Then
        Return -1
      Else
        Return 1
      End If
    End Function
  End Class

  Public Const Revit_Stress As Double = 3.28
  Public Const Revit_UnitWt As Double = 3.28

  ''' <summary>
  ''' Number of decimal places used by ParameterValueString, PointString and VectorRTheta when they
  ''' round doubles.
  ''' </summary>
  Private Const RoundPrecision As Integer = 6
  ''' <summary>
  ''' Divisor that PointString applies to each coordinate before rounding; a coordinate of 3.280839
  ''' prints as 1.
  ''' </summary>
  Private Const ConvertMetresToFeet As Double = 3.280839

  ''' <summary>
  ''' Each cross-reference or section field appears twice: an _F member for the structural framing
  ''' category and a _C member for structural columns. The two grid members appear once each.
  ''' GetNameFromParameter gives both members of a pair the same text name, while
  ''' GetUIDFromParameter gives every member its own GUID, so only the GUID tells the framing and
  ''' column definitions apart.
  ''' </summary>
  Public Enum GSAParameter
    GSA_Element_Reference_F
    GSA_Element_Reference_C
    GSA_Member_Reference_F
    GSA_Member_Reference_C
    GSA_Section_Name_F
    GSA_Section_Description_F
    GSA_Section_Reference_F
    GSA_Section_UniqueID_F
    Explicit_F
    GSA_Section_Name_C
    GSA_Section_Description_C
    GSA_Section_Reference_C
    GSA_Section_UniqueID_C
    Explicit_C
    GSA_Grid_Line
    GSA_Grid_Plane

  End Enum

  Public Enum MaterialType
    Generic
    Concrete
    Steel
  End Enum


#Region "Common"
  ' Purpose    : Getting Paramter Name from Grouop
  ' Context    : Revit
  ' Inputs     : ParameterName
  ' Returns    : Name
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function GetNameFromParameter(ByRef cParameter As GSAParameter) As String
    ' Returns the display name that the shared-parameter definition is created under, and that
    ' GetParameter uses when the GUID lookup fails.
    Dim strName As String = ""

    ' All sixteen enum members are listed, and each _F and _C pair shares one name, so the empty
    ' default is only returned for a value outside the enum.
    Select Case cParameter
      Case GSAParameter.GSA_Element_Reference_F, GSAParameter.GSA_Element_Reference_C
        strName = "GSA Element Reference"
      Case GSAParameter.GSA_Member_Reference_F, GSAParameter.GSA_Member_Reference_C
        strName = "GSA Member Reference"
      Case GSAParameter.GSA_Section_Name_F, GSAParameter.GSA_Section_Name_C
        strName = "GSA Section Name"
      Case GSAParameter.GSA_Section_Description_F, GSAParameter.GSA_Section_Description_C
        strName = "GSA Section Description"
      Case GSAParameter.GSA_Section_Reference_F, GSAParameter.GSA_Section_Reference_C
        strName = "GSA Section Reference"
      Case GSAParameter.GSA_Section_UniqueID_F, GSAParameter.GSA_Section_UniqueID_C
        strName = "GSA Section UniqueID"
      Case GSAParameter.Explicit_F, GSAParameter.Explicit_C
        strName = "Explicit"
      Case GSAParameter.GSA_Grid_Line
        strName = "GSA Grid Line"
      Case GSAParameter.GSA_Grid_Plane
        strName = "GSA Grid Plane"
    End Select
    Return strName
  End Function

  ' Purpose    : Getting Paramter GUID from Grouop
  ' Context    : Revit
  ' Inputs     : ParameterName
  ' Returns    : GUID
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function GetUIDFromParameter(ByRef cParameter As GSAParameter) As Guid

    ' Returns the fixed GUID under which each parameter's shared definition is created and then
    ' looked up.
    Dim strName As String = ""
    ' Every member maps to its own GUID literal. CreateSharedParameter binds these values, and
    ' GetParameter looks them up first. If one is changed, elements that already carry the old
    ' definition are only found by name, and the name cannot tell the _F and _C parameters apart.
    Select Case cParameter
      Case GSAParameter.GSA_Element_Reference_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A30"
      Case GSAParameter.GSA_Element_Reference_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A31"
      Case GSAParameter.GSA_Member_Reference_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A32"
      Case GSAParameter.GSA_Member_Reference_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A33"
      Case GSAParameter.GSA_Section_Name_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A34"
      Case GSAParameter.GSA_Section_Description_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A35"
      Case GSAParameter.GSA_Section_Reference_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A36"
      Case GSAParameter.GSA_Section_UniqueID_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A37"
      Case GSAParameter.Explicit_F
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A38"
      Case GSAParameter.GSA_Section_Name_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A39"
      Case GSAParameter.GSA_Section_Description_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A40"
      Case GSAParameter.GSA_Section_Reference_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A41"
      Case GSAParameter.GSA_Section_UniqueID_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A42"
      Case GSAParameter.Explicit_C
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A43"
      Case GSAParameter.GSA_Grid_Line
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A44"
      Case GSAParameter.GSA_Grid_Plane
        strName = "7223EE6B-DAE5-4332-86E9-5AADC00E0A45"
    End Select
    Dim uidValue As Guid
    Guid.TryParse(strName, uidValue)
    Return uidValue
  End Function

  ''' <summary>
  ''' Collects one XYZ for each element in the project base point category of the active document.
  ''' Each point is built from that element's east-west, north-south and elevation parameters, read
  ''' as raw AsDouble values in Revit internal units. The list is empty when the collector returns
  ''' no such element.
  ''' </summary>
  Public Shared Function GetProjectBasePoint(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication) As IList(Of XYZ)
    Dim pts As New List(Of XYZ)


    Dim categoryFilter As New ElementCategoryFilter(BuiltInCategory.OST_ProjectBasePoint)
    Dim collector As New FilteredElementCollector(m_revitObj.ActiveUIDocument.Document)
    Dim list As IList(Of Element) = collector.WherePasses(categoryFilter).ToElements


    For Each ele As Element In list
      Dim x As Double = ele.Parameter(BuiltInParameter.BASEPOINT_EASTWEST_PARAM).AsDouble
      Dim y As Double = ele.Parameter(BuiltInParameter.BASEPOINT_NORTHSOUTH_PARAM).AsDouble
      Dim Z As Double = ele.Parameter(BuiltInParameter.BASEPOINT_ELEVATION_PARAM).AsDouble
      pts.Add(New XYZ(x, y, Z))

    Next

    Return pts

  End Function

  ' Purpose    : Getting the Paramter from the Given Name
  ' Context    : Revit
  ' Inputs     : ParameterName
  ' Returns    : Parameter
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function ParameterFromName(ByVal parameterName As String, ByVal iterParameter As Autodesk.Revit.DB.ParameterSetIterator) As Autodesk.Revit.DB.Parameter

    ' Linear scan of a parameter set for the first parameter whose definition name equals
    ' parameterName exactly. The result is Nothing when no name matches or the set is empty.
    ' LoadFamily uses it to find type parameters by the keys of its dimension list.
    Dim cParameter As Autodesk.Revit.DB.Parameter = Nothing


    ' Reset places the iterator before the first item, so a caller may pass an iterator that has
    ' already been used. MoveNext must then run once before Current is read.
    iterParameter.Reset()
    Dim bMoveNext As Boolean
    bMoveNext = iterParameter.MoveNext()
    Dim bParaFound As Boolean
    bParaFound = False

    While bMoveNext
      Dim Obj As Object = iterParameter.Current
      If TypeOf (Obj) Is Autodesk.Revit.DB.Parameter Then

        cParameter = DirectCast(Obj, Autodesk.Revit.DB.Parameter)
        ' The comparison is ordinal and case-sensitive: 'width' does not match a parameter named
        ' 'Width'.
        If parameterName = cParameter.Definition.Name Then
          bParaFound = True
        End If
      End If

      If bParaFound Then
        Exit While
      End If
      bMoveNext = iterParameter.MoveNext()
    End While

    ' After a loop with no match, cParameter still holds the last parameter visited. It is cleared
    ' here so that a missing name returns Nothing rather than an unrelated parameter.
    If (bParaFound.Equals(False)) Then
      cParameter = Nothing
    End If

    Return cParameter
  End Function

  ' Purpose    : Name to Revit
  ' Context    : Revit
  ' Inputs     : GSA Name,gsObj (GSA Object)
  ' Returns    : String Revit Name
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function NameToRevit(ByRef cName As String, ByRef usage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage, ByRef gsObj As Pellenex.Gsa.DotNetHelpers.GsaComUtil, ByRef revitFamily As String, ByRef bFamilyFound As Boolean) As String

    ' Looks up the Revit family and family type mapped to a section description in the SQLite file
    ' at gsObj.MappingPath. COLUMN usage reads the GsRvt_Columns table, and any other usage reads
    ' GsRvt_Framing. The first matching row sets revitFamily and bFamilyFound and supplies the
    ' returned type name. No match, or any exception during open or query, gives an empty string
    ' with bFamilyFound False.
    Dim strRevitName As String = ""
    ' The outputs are reset before anything can fail, so a caller sees False and an empty family
    ' even when the query throws and the Catch swallows the exception.
    bFamilyFound = False
    revitFamily = ""
    Dim cn As SQLiteConnection = Nothing
    Try

      Dim source As String = "data source= " + gsObj.MappingPath

      Dim GsrRvtdataSet As New DataSet
      cn = New SQLiteConnection(source)
      cn.Open()
      Dim da As SQLiteDataAdapter = Nothing
      Dim cmd As SQLiteCommand = Nothing
      If (usage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.COLUMN)) Then
        cmd = New SQLiteCommand("Select Revit_Family,Revit_Family_Type From GsRvt_Columns where GSA_Section_Description=@desc", cn)
      Else
        cmd = New SQLiteCommand("Select Revit_Family,Revit_Family_Type From GsRvt_Framing where GSA_Section_Description=@desc", cn)
      End If
      ' The description is bound as a command parameter, so quotes and other SQL characters in it
      ' are matched literally and not parsed as SQL.
      cmd.Parameters.AddWithValue("@desc", cName.ToString())
      da = New SQLiteDataAdapter(cmd)

      da.Fill(GsrRvtdataSet)
      cn.Close()
      ' Only the first row is used when several rows share a description. The SELECT has no ORDER
      ' BY, so SQLite decides which row that is.
      If (GsrRvtdataSet.Tables(0).Rows.Count > 0) Then
        bFamilyFound = True
        ' Column 0 is Revit_Family and column 1 is Revit_Family_Type, in the order the SELECT
        ' names them.
        revitFamily = GsrRvtdataSet.Tables(0).Rows(0)(0).ToString()
        strRevitName = GsrRvtdataSet.Tables(0).Rows(0)(1).ToString()

        Return strRevitName
      Else
        bFamilyFound = False
      End If

    Catch ex As Exception
    Finally
      ' The connection is closed on every path, a failed query included.
      If cn IsNot Nothing Then cn.Close()
    End Try
    Return strRevitName
  End Function
  Shared Function ParameterFromName1(ByVal parameterName As String, ByVal iterParameter As Autodesk.Revit.DB.ParameterSetIterator) As Autodesk.Revit.DB.Parameter

    ' Walks the whole parameter set and records each definition name in a local hashtable keyed by
    ' its position in the iteration (0, 1, 2 and so on).
    Dim cParameter As Autodesk.Revit.DB.Parameter = Nothing

    Dim m_htb As Hashtable
    iterParameter.Reset()
    m_htb = New Hashtable()
    Dim cCount As Integer = 0
    Dim bMoveNext As Boolean = iterParameter.MoveNext()
    Dim bParaFound As Boolean = False

    While bMoveNext
      Dim Obj As Object = iterParameter.Current
      If TypeOf (Obj) Is Autodesk.Revit.DB.Parameter Then

        cParameter = DirectCast(Obj, Autodesk.Revit.DB.Parameter)

        ' Hashtable.Add throws on a repeated key, but cCount rises after every add, so keys never
        ' repeat.
        m_htb.Add((cCount), cParameter.Definition.Name)
        cCount = cCount + 1
      End If
      If bParaFound Then
        Exit While
      End If
      bMoveNext = iterParameter.MoveNext()
    End While

    If (bParaFound.Equals(False)) Then
      cParameter = Nothing
    End If

    Return cParameter
  End Function
  ' Purpose    : Built-in parameter from name
  ' Context    : Revit
  ' Inputs     : Parameter name
  ' Returns    : BuiltInParameter
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function SecBuilInParameter(ByVal oParameterName As String) As BuiltInParameter

    ' Exact, case-sensitive match on four literal names. 'Marks' and any name not listed,
    ' including a different casing such as 'description', both return DOOR_FRAME_TYPE. A Nothing
    ' argument throws on Equals.
    If oParameterName.Equals("Description") Then
      Return BuiltInParameter.ALL_MODEL_DESCRIPTION
    ElseIf oParameterName.Equals("Comment") Then
      Return BuiltInParameter.ALL_MODEL_TYPE_COMMENTS
    ElseIf oParameterName.Equals("Name") Then
      Return BuiltInParameter.DOOR_NUMBER
    ElseIf oParameterName.Equals("Marks") Then
      Return BuiltInParameter.DOOR_FRAME_TYPE
    End If
    Return BuiltInParameter.DOOR_FRAME_TYPE

  End Function

  ' Purpose    : Getting Paramter Value
  ' Context    : Revit
  ' Inputs     : Parameter
  ' Returns    : Parameter Value
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function ParameterValueString(ByVal oParameter As Autodesk.Revit.DB.Parameter) As String
    ' Turns a parameter into text according to its storage type. Doubles are rounded to
    ' RoundPrecision places, so 1.23456789 gives '1.234568'. Element ids become 'ID: ' followed by
    ' the integer, integers are printed as they are, and strings are returned as stored. A Nothing
    ' parameter or any other storage type gives an empty string. IsExplicit relies on this text to
    ' decide whether a value is present.
    Dim strValue As String = ""
    If oParameter IsNot Nothing Then
      Select Case oParameter.StorageType
        Case StorageType.Double
          ' Math.Round uses round-half-to-even by default, and ToString formats with the current
          ' culture, so the decimal separator can be a comma on some systems.
          strValue = (Math.Round(oParameter.AsDouble, RoundPrecision)).ToString()
        Case StorageType.ElementId
          strValue = "ID: " & oParameter.AsElementId.IntegerValue.ToString()
        Case StorageType.Integer
          strValue = oParameter.AsInteger.ToString()
        Case StorageType.String
          ' AsString can return Nothing for a string parameter that has never been set, and that
          ' Nothing is passed back to the caller.
          strValue = oParameter.AsString()
        Case Else
          strValue = ""
      End Select
    End If
    Return strValue
  End Function

  ' Purpose    : Getting Point String
  ' Context    : Revit
  ' Inputs     : Point
  ' Returns    : string
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function PointString(ByVal point As XYZ) As String
    ' Each coordinate is divided by ConvertMetresToFeet, rounded to RoundPrecision places, and the
    ' three results are joined with ', '. Example: XYZ(3.280839, 6.561678, 0) gives '1, 2, 0'.
    Dim str As String = ""
    str = Math.Round(point.X / ConvertMetresToFeet, RoundPrecision).ToString & ", " & Math.Round(point.Y / ConvertMetresToFeet, RoundPrecision).ToString & ", " & Math.Round(point.Z / ConvertMetresToFeet, RoundPrecision).ToString
    Return str
  End Function

  ' Purpose    : Getting Points Array
  ' Context    : Revit
  ' Inputs     : FamilyInstance, Options, Getting Points
  ' Returns    : Points
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Sub PointsArray(ByRef columnm As FamilyInstance, ByRef options As Options, ByRef arrayPoints As IList(Of XYZ))
    ' Replaces the caller's arrayPoints with the end points of the analytical model, two per
    ' curve. A single-curve model yields its start and end points. A multi-curve model yields the
    ' start and end of each raw curve that is a Line. With no analytical model the caller gets an
    ' empty list, never Nothing.
    Dim model As AnalyticalModel = columnm.GetAnalyticalModel()
    Dim listPoints As New List(Of XYZ)

    If model IsNot Nothing Then
      If model.IsSingleCurve Then
        Dim baseCurve As Curve = model.GetCurve()
        If baseCurve IsNot Nothing Then
          listPoints.Add(baseCurve.EndPoint(0))
          listPoints.Add(baseCurve.EndPoint(1))
        End If
      Else
        Dim curves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.RawCurves)
        For Each baseCur As Curve In curves
          ' Only Line curves add points here, so a model made of two lines and one arc gives four
          ' points.
          If TypeOf baseCur Is Line AndAlso baseCur IsNot Nothing Then
            listPoints.Add(baseCur.EndPoint(0))
            listPoints.Add(baseCur.EndPoint(1))
          End If
        Next
      End If
    End If
    ' arrayPoints is ByRef, so the caller's variable is replaced by this new list rather than
    ' having points appended to it.
    arrayPoints = listPoints
  End Sub

  ''' <summary>
  ''' Checks that a point list has enough points to build a curve: at least three when bArc is set,
  ''' two otherwise. Example: a two-point list passes as a line but fails with bArc True.
  ''' </summary>
  Shared Function CheckMinPoint(ByRef List As IList(Of XYZ), Optional bArc As Boolean = False) As Boolean
    If bArc Then
      If List.Count >= 3 Then Return True
    ElseIf List.Count >= 2 Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Returns True as soon as any one entry of the three lists is usable: a line list with two
  ''' points, an arc list with three, or a tessellated curve with two. Empty outer lists add nothing
  ''' to the result, but all three lists must be non-Nothing. GetPhysicalCoor always fills them in
  ''' that state.
  ''' </summary>
  Shared Function CheckMinPoint(ByRef lListArr As IList(Of IList(Of XYZ)), ByRef lListARc As IList(Of IList(Of XYZ)), ByRef lListNonStandard As IList(Of IList(Of XYZ))) As Boolean
    Dim i As Integer = 0
    If lListArr.Count > 0 Then
      For i = 0 To lListArr.Count - 1
        If lListArr(i).Count >= 2 Then Return True
      Next
    End If
    If lListARc.Count > 0 Then
      For i = 0 To lListARc.Count - 1
        If lListARc(i).Count >= 3 Then Return True
      Next
    End If
    If lListNonStandard.Count > 0 Then
      For i = 0 To lListNonStandard.Count - 1
        If lListNonStandard(i).Count >= 2 Then Return True
      Next
    End If
    Return False
  End Function

  ' Purpose    : Getting Physical Coordinates
  ' Context    : Revit
  ' Inputs     : FamilyInstance, offset flag, offsets, point lists
  ' Returns    : Line, arc and other curve points with offsets
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Sub GetPhysicalCoor(ByRef beam As FamilyInstance, bNoOffset As Boolean, ByRef offset1 As XYZ, ByRef offset2 As XYZ, ByRef lListArr As IList(Of IList(Of XYZ)), ByRef lListARc As IList(Of IList(Of XYZ)), ByRef lListNonStandard As IList(Of IList(Of XYZ)), ByRef IsMemberExport As Boolean)
    ' Sorts the analytical curves of a beam or column into three new lists: two-point lines,
    ' tessellated arcs with the arc centre appended last, and tessellated curves of any other
    ' kind. The three lists are always replaced, so nothing from an earlier call carries over, and
    ' a member without an analytical model leaves them empty. CheckMinPoint and GetArcPoint read
    ' the lists built here.
    lListArr = New List(Of IList(Of XYZ))
    lListARc = New List(Of IList(Of XYZ))
    lListNonStandard = New List(Of IList(Of XYZ))
    Dim model As AnalyticalModel = beam.GetAnalyticalModel()

    If model IsNot Nothing Then
      ' With bNoOffset set, offset1 and offset2 keep whatever the caller passed in, and only the
      ' rigid-link deltas below are added to them. Those inputs must therefore be XYZ values and
      ' not Nothing, because the addition at the end needs them.
      If Not bNoOffset Then
        offset1 = model.GetOffset(AnalyticalElementSelector.StartOrBase)
        offset2 = model.GetOffset(AnalyticalElementSelector.EndOrTop)
      End If
      Dim listPoints As New List(Of XYZ)
      If model.IsSingleCurve Then
        Dim baseCurve As Curve = model.GetCurve()
        If baseCurve IsNot Nothing Then
          If TypeOf baseCurve Is Line Then
            Dim linePoints As New List(Of XYZ)
            Dim pLine As Line = DirectCast(baseCurve, Line)
            If pLine IsNot Nothing Then
              linePoints.Add(baseCurve.EndPoint(0))
              linePoints.Add(baseCurve.EndPoint(1))
              lListArr.Add(linePoints)
            End If
          End If
          If TypeOf baseCurve Is Arc Then
            Dim pArc As Arc = DirectCast(baseCurve, Arc)
            If pArc IsNot Nothing Then
              ' The centre is added after the tessellated points, so the earlier entries stay in
              ' curve order and the last entry is always the centre.
              Dim arcPoints As IList(Of XYZ) = pArc.Tessellate()
              arcPoints.Add(pArc.Center)
              lListARc.Add(arcPoints)
            End If
          End If
        End If
      Else
        ' Each raw curve is classified on its own, so one model can add entries to all three
        ' lists. The final Else takes every curve type that is neither Line nor Arc.
        Dim curves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.RawCurves)
        For Each baseCur As Curve In curves
          If TypeOf baseCur Is Line Then
            Dim linePoints As New List(Of XYZ)
            Dim pLine As Line = DirectCast(baseCur, Line)
            If pLine IsNot Nothing Then
              linePoints.Add(pLine.EndPoint(0))
              linePoints.Add(pLine.EndPoint(1))
              lListArr.Add(linePoints)
            End If
          ElseIf TypeOf baseCur Is Arc Then
            Dim pArc As Arc = DirectCast(baseCur, Arc)
            If pArc IsNot Nothing Then
              Dim arcPoints As IList(Of XYZ) = pArc.Tessellate()
              arcPoints.Add(pArc.Center)
              lListARc.Add(arcPoints)
            End If
          Else
            Dim curvePoints As IList(Of XYZ) = baseCur.Tessellate()
            lListNonStandard.Add(curvePoints)
          End If
        Next
      End If
    End If

    Dim dStartX As Double = 0
    Dim dStartY As Double = 0
    Dim dStartZ As Double = 0
    Dim dEndX As Double = 0
    Dim dEndY As Double = 0
    Dim dEndZ As Double = 0

    ' Rigid links are read only when the model reports it can have them. The delta for each end is
    ' that link's end point minus its start point, and it stays zero when the end has no link.
    ' Example: a start link running from (0,0,0) to (0,0,0.5) adds (0,0,0.5) to offset1.
    If model IsNot Nothing AndAlso model.CanHaveRigidLinks() Then
      Dim endLink As Curve = Nothing
      Dim startLink As Curve = Nothing
      ' Any exception while reading the model curve or a link is swallowed. A link found before
      ' the failure is still used, and the other delta stays zero.
      Try
        Dim modelCurve As Curve = model.GetCurve()
        Dim selector As New AnalyticalModelSelector(modelCurve)
        selector.CurveSelector = AnalyticalCurveSelector.StartPoint
        startLink = model.GetRigidLink(selector)
        selector.CurveSelector = AnalyticalCurveSelector.EndPoint
        endLink = model.GetRigidLink(selector)
      Catch ex As Exception
      End Try

      If startLink IsNot Nothing Then
        dStartX = startLink.EndPoint(1).X - startLink.EndPoint(0).X
        dStartY = startLink.EndPoint(1).Y - startLink.EndPoint(0).Y
        dStartZ = startLink.EndPoint(1).Z - startLink.EndPoint(0).Z
      End If
      If endLink IsNot Nothing Then
        dEndX = endLink.EndPoint(1).X - endLink.EndPoint(0).X
        dEndY = endLink.EndPoint(1).Y - endLink.EndPoint(0).Y
        dEndZ = endLink.EndPoint(1).Z - endLink.EndPoint(0).Z
      End If
    End If

    ' The deltas are added after the offsets were read, so each returned offset is the analytical
    ' offset plus the rigid-link vector at that end.
    Dim startRigid As New XYZ(dStartX, dStartY, dStartZ)
    Dim endRigid As New XYZ(dEndX, dEndY, dEndZ)
    offset1 = offset1 + startRigid
    offset2 = offset2 + endRigid
  End Sub

#End Region
  ' Purpose    : Getting Arc points
  ' Context    : Revit
  ' Inputs     : General points
  ' Returns    : Arc points
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function GetArcPoint(ByVal arcList As IList(Of XYZ)) As IList(Of XYZ)
    ' Takes the first point, a point near the middle, and the last point on the arc, the entry
    ' before the centre that GetPhysicalCoor appends. Example: 11 entries (10 tessellated points
    ' plus the centre) give cCount 10 and cIndex 5, so indices 0, 4 and 9 are picked. Fewer than
    ' three entries throws on the index.
    Dim newList As New List(Of XYZ)
    newList.Add(arcList(0))
    Dim cCount As Integer = arcList.Count - 1
    Dim cIndex As Integer = 0
    If (cCount Mod 2 = 0) Then
      cIndex = cCount / 2
    Else
      ' For an odd cCount such as 7, cIndex is (7-1)/2+1 = 4, so arcList(3) and arcList(6) are
      ' taken along with arcList(0). The / operator gives a Double here, which is converted back
      ' to Integer on assignment.
      cIndex = ((cCount - 1) / 2) + 1
    End If

    newList.Add(arcList(cIndex - 1))
    newList.Add(arcList(cCount - 1))
    Return newList
  End Function

  ' Purpose    : Getting Beam Coordinates
  ' Context    : Revit
  ' Inputs     : FamilyInstance, offset 1, offset2, bIsCurve
  ' Returns    : Beam Coordinates
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function GetBeamCoor(ByRef beam As FamilyInstance, ByRef offset1 As XYZ, _
                                      ByRef offset2 As XYZ, ByRef bIsCurve As Boolean) As IList(Of XYZ)
    ' Returns the analytical end points of a beam together with its offsets, or Nothing when the
    ' beam has no analytical model. A single-curve model returns its two end points, zero offsets
    ' and bIsCurve False. A multi-curve model returns the ends of each Line in order, sets
    ' bIsCurve True when any other curve type is present, and takes both offsets from the model.
    ' On that path bIsCurve is only ever set to True, so its starting value comes from the caller.
    Dim model As AnalyticalModel = beam.GetAnalyticalModel()
    If (model Is Nothing) Then
      Return Nothing
    End If
    Dim listReturn As New List(Of XYZ)
    Dim linearList As New List(Of XYZ)
    Dim curves As IList(Of Curve)

    If model.IsSingleCurve Then
      Dim baseCurve As Curve = model.GetCurve()
      ' If GetCurve returns Nothing, the list comes back empty, and the offsets and bIsCurve keep
      ' the values the caller passed in.
      If baseCurve IsNot Nothing Then
        listReturn.Add(baseCurve.EndPoint(0))
        listReturn.Add(baseCurve.EndPoint(1))
        offset1 = New XYZ(0, 0, 0)
        offset2 = New XYZ(0, 0, 0)
        bIsCurve = False
      End If
      Return listReturn
    Else
      curves = model.GetCurves(AnalyticalCurveType.RawCurves)
    End If

    For Each baseCur As Curve In curves
      If baseCur IsNot Nothing Then
        If TypeOf (baseCur) Is Line Then
          listReturn.Add(baseCur.EndPoint(0))
          listReturn.Add(baseCur.EndPoint(1))
        Else
          bIsCurve = True
        End If
      End If
    Next

    offset1 = model.GetOffset(AnalyticalElementSelector.StartOrBase)
    offset2 = model.GetOffset(AnalyticalElementSelector.EndOrTop)


    Return listReturn
  End Function
  ' Purpose    : Comparing XYZ
  ' Context    : Revit
  ' Inputs     : Two Points, precision
  ' Returns    : True when the distance between them is below the precision
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function CompareXYZ(ByVal s As XYZ, ByVal t As XYZ, ByVal precision As Double) As Boolean
    ' Euclidean distance test with a strict less-than, so points exactly precision apart count as
    ' different. Example: (0,0,0) and (0.003,0.004,0) are 0.005 apart, which gives True for
    ' precision 0.01 and False for 0.001.
    Dim diff As XYZ = s.Subtract(t)
    If diff.GetLength < precision Then Return True
    Return False
  End Function

  ' Purpose    : Elevation Comparer
  ' Context    : Revit
  ' Inputs     : 
  ' Returns    : IComparer<double>
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function ElevationComparer() As IComparer(Of Double)
    ' Returns a new tolerance-based comparer on each call, for sorted collections keyed by
    ' elevation such as the level map GetNearestLevel reads.
    Return New ElevationComparerHelper
  End Function

  ' Purpose    : Checking Symbol Existing
  ' Context    : Revit
  ' Inputs     : string name, string family name, revit,  section usage
  ' Returns    : true/false
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function SymbolExist(ByRef name As String, ByRef familyName As String, ByRef revit As Autodesk.Revit.UI.UIApplication, ByRef symbol As FamilySymbol, ByVal usage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage) As Boolean

    ' Scans every family type in the active document for one whose name equals name exactly and
    ' whose category name contains 'Columns' for COLUMN usage or 'Framing' for FRAMING usage. The
    ' first match is returned through symbol. Any other usage value never matches, and symbol is
    ' left unchanged when the result is False.
    Dim setOftypes As New FilteredElementCollector(revit.ActiveUIDocument.Document)

    ' OfClass narrows the collector in place, so the enumerator yields only FamilySymbol elements.
    ' The TypeOf test still guards the cast.
    setOftypes.OfClass(GetType(FamilySymbol))
    Dim enumerator As IEnumerator
    enumerator = setOftypes.GetEnumerator

    While enumerator.MoveNext

      If TypeOf enumerator.Current Is FamilySymbol Then
        Dim type As FamilySymbol = CType(enumerator.Current, FamilySymbol)
        If type.Name.Equals(name) Then
          If usage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.COLUMN) AndAlso type.Category.Name.Contains("Columns") Then
            symbol = type
            Return True
          ElseIf usage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) AndAlso type.Category.Name.Contains("Framing") Then
            symbol = type
            Return True
          End If
        End If
      End If

    End While
    Return False
  End Function
  ' Purpose    : Checking Symbol Existing
  ' Context    : Revit
  ' Inputs     : string uid, string name, revit
  ' Returns    : true/false
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function SymbolExist(ByRef UID As String, ByRef name As String, ByRef revit As Autodesk.Revit.UI.UIApplication) As Boolean

    ' Finds the family type with the given UniqueId and reports its name as 'Family>Type', the
    ' same format that LoadFamilySymbol and LoadFamily return. name is left unchanged when no type
    ' matches.
    Dim setOftypes As New FilteredElementCollector(revit.ActiveUIDocument.Document)

    setOftypes.OfClass(GetType(FamilySymbol))
    Dim enumerator As IEnumerator
    enumerator = setOftypes.GetEnumerator

    While enumerator.MoveNext

      If TypeOf enumerator.Current Is FamilySymbol Then
        Dim type As FamilySymbol = CType(enumerator.Current, FamilySymbol)
        If type.UniqueId.Equals(UID) Then
          name = type.Family.Name & ">" & type.Name
          Return True
        End If
      End If

    End While

    Return False
  End Function
  ' Purpose    : Loading Family Symbol
  ' Context    : Revit
  ' Inputs     : Rvitapp,name, filename, familyname, uid,  section usage, override
  ' Returns    : true/false
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function LoadFamilySymbol(ByRef revit As Autodesk.Revit.UI.UIApplication, ByRef name As String, ByRef fileName As String, ByRef familyName As String, ByRef uid As String, ByVal usage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage, ByRef override As Boolean) As Boolean
    ' Makes a named family type available in the document, loading it from the .rfa file fileName
    ' found under the application's library paths. If the file cannot be found, the type must
    ' already exist in the document, or the result is False. With the file present, override
    ' reloads the type through document.LoadFamilySymbol with a FamilyOption. Without override, an
    ' existing type is reused and the file is loaded only when the type is missing. On success
    ' name becomes 'Family>Type' and uid the type's UniqueId.
    Dim flag As Boolean = False

    Dim document As Document = revit.ActiveUIDocument.Document
    Dim type As FamilySymbol = Nothing
    ' When FindFile gives Nothing, the concatenation below leaves only fileName. File.Exists then
    ' checks that relative path against the process's current directory.
    Dim strDirectory As String = FindFile(revit, fileName)
    strDirectory += fileName
    If Not System.IO.File.Exists(strDirectory) Then
      ' This check fills type as a side effect, so the success branch below can report the type's
      ' name even though nothing is loaded.
      flag = SymbolExist(name, familyName, revit, type, usage)
      If Not flag Then
        Return False
      End If
    End If
    Try
      If IO.File.Exists(strDirectory) Then
        If override Then
          flag = document.LoadFamilySymbol(strDirectory, name, New FamilyOption, type)
        Else
          ' SymbolExist runs first so that an existing type of the right category is reused rather
          ' than loaded again from the file.
          flag = SymbolExist(name, familyName, revit, type, usage)
          If flag = False Then flag = document.LoadFamilySymbol(strDirectory, name, type)
        End If
      End If



      ' name and uid are rewritten only on success with a type in hand, so on failure the caller
      ' keeps the name it passed in.
      If flag And Not type Is Nothing Then
        name = type.Family.Name & ">" & type.Name
        uid = type.UniqueId

      End If

    Catch ex As Exception

    End Try
    Return flag
  End Function
  ' Purpose    : Loading Family
  ' Context    : Revit
  ' Inputs     : Rvitapp, Filename, Symbol Name, Dimensions, uid
  ' Returns    : Success
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function LoadFamily(ByRef revit As Autodesk.Revit.UI.UIApplication, ByRef filename As String, ByRef symbolName As String, ByRef dimensions As System.Collections.SortedList, ByRef uid As String) As Boolean

    ' Makes sure the family in filename is loaded, gets or creates a type named symbolName in it,
    ' and writes each dimension onto that type by parameter name. On return, symbolName holds
    ' 'Family>Type' and uid the type's UniqueId. False means the file was not found, the family
    ' failed to load, or the family had no types. A dimension that cannot be written also gives
    ' False, but the type stays in the document.
    Dim bAlreadyExist As Boolean
    Dim pFamily As Autodesk.Revit.DB.Family = Nothing

    ' FindFile returns Nothing when no library path holds the file, so the method stops before
    ' building a path.
    Dim strDirectory As String = FindFile(revit, filename)
    If strDirectory Is Nothing Then
      Return False
    End If

    strDirectory = strDirectory + filename
    If Not (System.IO.File.Exists(strDirectory)) Then
      Return False
    End If
    ' Step 1:
    ' Checking If Family Can be loaded or not.
    Dim setOftypes As FilteredElementCollector = New FilteredElementCollector(revit.ActiveUIDocument.Document)

    setOftypes.OfClass(GetType(Family))
    Dim enumerator As IEnumerator
    enumerator = setOftypes.GetEnumerator
    enumerator.Reset()

    While enumerator.MoveNext
      Dim pFam As Family = CType(enumerator.Current, Family)
      If pFam Is Nothing Then
        Continue While
      End If

      ' The family name is the file name up to its first dot: 'Beam.rfa' looks for a family named
      ' 'Beam', and 'A.B.rfa' looks for 'A'.
      Dim strFileFamilyName As String = filename.Substring(0, filename.IndexOf("."))
      If String.Equals(strFileFamilyName, pFam.Name) Then
        pFamily = pFam
        Exit While
      End If
    End While
    If pFamily Is Nothing Then

      Try
        ' LoadFamily fills pFamily through its ByRef argument. A False return or an exception
        ' leaves nothing to work with, so the method gives up.
        If Not revit.ActiveUIDocument.Document.LoadFamily(strDirectory, pFamily) Then
          Return False
        End If
      Catch ex As Exception
        Return False
      End Try

    End If
    ' Step 2:
    ' Creating Duplicate Family Type.
    bAlreadyExist = False
    Dim pFamilySymbolType As Autodesk.Revit.DB.FamilySymbol = Nothing
    Dim pCurrentFamilySymbolType As Autodesk.Revit.DB.FamilySymbol = Nothing
    ' The loop reuses the declared variable pFamilySymbolType, so when no name matches it still
    ' holds the last type visited. That type then becomes the source for Duplicate below.
    For Each pFamilySymbolType In pFamily.Symbols

      If pFamilySymbolType Is Nothing Then
        Continue For
      End If
      If String.Equals(pFamilySymbolType.Name, symbolName) Then
        bAlreadyExist = True
        Exit For
      End If
    Next
    ' The variable is Nothing here when the loop visited no type at all, which means the family
    ' has no types to copy.
    If pFamilySymbolType Is Nothing Then
      Return False ''No Type for the Family.
    End If

    If bAlreadyExist Then
      pCurrentFamilySymbolType = pFamilySymbolType
    Else
      ' Duplicate copies the visited type's values under the new name, so the dimensions written
      ' in step 3 start from that type's values.
      pCurrentFamilySymbolType = DirectCast(pFamilySymbolType.Duplicate(symbolName), Autodesk.Revit.DB.FamilySymbol)
    End If

    Dim strFamilyName As String = pCurrentFamilySymbolType.Family.Name
    Dim strCategoryName As String = pCurrentFamilySymbolType.Category.Name
    Dim strSymbolName As String = pCurrentFamilySymbolType.Name

    symbolName = strFamilyName & ">" & strSymbolName
    uid = pCurrentFamilySymbolType.UniqueId
    ' Step 3:
    ' Writing Value to the Parameter.
    Dim bReturn As Boolean = True
    ' dimensions is a SortedList, so its entries arrive in key order as DictionaryEntry pairs.
    ' Keys must match type parameter names exactly, and keys with no matching parameter are
    ' skipped without affecting the result.
    For Each dimension In dimensions

      Dim keyValue As DictionaryEntry = dimension

      Dim key1 As String = CStr(keyValue.Key)

      Dim oParameter As Parameter = ParameterFromName(key1, pCurrentFamilySymbolType.Parameters.ForwardIterator)

      If oParameter Is Nothing Then
        Continue For
      End If

      Try
        ' An exception from CDbl on a non-numeric value, or from Set, marks the whole call False,
        ' but the loop carries on with the remaining dimensions.
        Dim dValue As Double = CDbl(keyValue.Value)

        oParameter.[Set](dValue)
      Catch ex As Exception
        bReturn = False
      End Try
    Next

    Return bReturn
  End Function

  ' Purpose    : Finding file
  ' Context    : Revit
  ' Inputs     : Rvitapp,file name
  ' Returns    : Directory
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function FindFile(rvtApp As Autodesk.Revit.UI.UIApplication, fileName As String) As String
    ' Searches each library path registered in the Revit application with
    ' DotNetHelpers.Utils.SearchFile and returns the first hit, with a trailing backslash added if
    ' it is missing. Paths that do not exist on disk are skipped. No hit, or any exception during
    ' the search, gives Nothing. Callers append fileName to the result, so it is used as a
    ' directory.
    Dim paths As IDictionary(Of String, String) = rvtApp.Application.GetLibraryPaths

    Try
      For Each pathPair As KeyValuePair(Of String, String) In paths
        Dim name As String = pathPair.Value
        If IO.Directory.Exists(name) Then
          Dim fullPath As String = DotNetHelpers.Utils.SearchFile(name, fileName)
          If fullPath IsNot Nothing Then
            ' L is the last character. The backslash is added so that callers can join the file
            ' name by plain concatenation.
            Dim L As Char = fullPath(fullPath.Length - 1)
            If Not L.Equals("\"c) Then
              fullPath += "\"
            End If
            Return fullPath
          End If
        End If
      Next

    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ' Purpose    : Getting Nearest Level
  ' Context    : Revit
  ' Inputs     : Elevation, Document, Map of level elevations
  ' Returns    : Level
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function GetNearestLevel(elevation As Double, ByRef revitObj As Document, ByRef map As SortedList(Of Double, String)) As Level
    ' Picks a level for an elevation from map, whose keys are elevations in ascending order and
    ' whose values are the strings passed to Document.Element. An exact key wins. Below the lowest
    ' key the lowest level is returned, above the highest key the highest, and otherwise the level
    ' just below the elevation. map must not be empty. Example: keys 0, 10 and 20 with elevation
    ' 14 give the level at 10. If the caller built the map with ElevationComparer, ContainsKey
    ' also accepts near-equal elevations.
    If map.ContainsKey(elevation) Then
      Dim Key As String = map(elevation)
      Dim stbLevel As Level = DirectCast(revitObj.Element(Key), Level)
      Return stbLevel
    End If
    ' Keys are sorted ascending, so Keys(0) is the lowest elevation. Example: elevation -3 with
    ' keys 0 and 10 gives the level at 0.
    If map.Keys(0) > elevation Then
      Dim Key As String = map.Values(0)
      Return DirectCast(revitObj.Element(Key), Level)

    End If
    Dim cCount As Integer = map.Count
    If map.Keys(cCount - 1) < elevation Then
      ' Above the highest level, the highest one is returned.
      Dim Key As String = map.Values(cCount - 1)

      Return DirectCast(revitObj.Element(Key), Level)

    End If


    ' Elevations equal to a key, and those outside the key range, were handled above. The loop
    ' therefore stops at the first key strictly above the elevation, and stepping back one leaves
    ' cIndex between 0 and cCount-2.
    Dim cIndex As Integer = 0
    Dim bFound As Boolean = False
    For cIndex = 0 To cCount - 1
      Dim dElevation As Double = map.Keys(cIndex)
      If dElevation > elevation Then
        bFound = True
        Exit For
      End If
    Next
    cIndex = cIndex - 1
    Dim cKey As String = map.Values(cIndex)
    Dim cLevel As Level = DirectCast(revitObj.Element(cKey), Level)
    Return cLevel

  End Function


  ''' <summary>
  ''' Finds the structural material of a beam or column and returns its UniqueId, or an empty
  ''' string. It scans the instance parameters for the first one named 'Column Material', 'Beam
  ''' Material' or 'Structural Material' that stores an element id. That parameter must also sit in
  ''' the Materials group with the Material type; if it does not, the result is an empty string.
  ''' </summary>
  Shared Function MaterialId(ByRef familyComponent As FamilyInstance, ByRef revit As Autodesk.Revit.UI.UIApplication) As String
    Dim constrMat As Material = Nothing
    For Each param As Object In familyComponent.Parameters
      If Not TypeOf param Is Parameter Then Continue For
      Dim oParameter As Parameter = DirectCast(param, Parameter)
      If oParameter IsNot Nothing Then

        Select Case oParameter.Definition.Name
          Case "Column Material", "Beam Material", "Structural Material"
            ' The first matching name that stores an element id decides the result. If the group
            ' or type test then fails, constrMat stays Nothing and an empty string is returned
            ' without checking further parameters.
            If oParameter.StorageType = StorageType.ElementId Then
              If (oParameter.Definition.ParameterGroup = BuiltInParameterGroup.PG_MATERIALS) AndAlso _
                (oParameter.Definition.ParameterType = ParameterType.Material) Then

                ' An invalid id means the instance names no material, so the material of the
                ' instance's category is used instead, when the instance has a category.
                If ElementId.InvalidElementId = oParameter.AsElementId Then
                  If familyComponent.Category IsNot Nothing Then
                    constrMat = familyComponent.Category.Material
                  End If
                Else
                  ' An id that resolves to something other than a Material returns an empty string
                  ' at once.
                  Dim element As Element = revit.ActiveUIDocument.Document.Element(oParameter.AsElementId)
                  If Not TypeOf element Is Material Then
                    Return ""
                  Else
                    constrMat = DirectCast(element, Material)
                  End If
                End If
              End If

              If constrMat IsNot Nothing Then
                Return constrMat.UniqueId
              Else
                Return ""
              End If
            End If
        End Select
      End If
    Next
    Return ""
  End Function

  ' Purpose    : Check geometry of analytical member slope
  ' Context    : Revit
  ' Inputs     : start point and end point of analytical
  ' Returns    : true when the member is vertical
  Public Shared Function IsVertical(startpoint As Autodesk.Revit.DB.XYZ, endpoint As Autodesk.Revit.DB.XYZ) As Boolean
    ' A member counts as vertical when its start and end share X and Y within a fixed 0.01. Z is
    ' not compared, so two identical points also count as vertical. Both
    ' CreateFamilyInstance_Framing and the first CreateFamilyInstance_Column use this overload.
    Dim bIscontinueY As Boolean = DotNetHelpers.Utils.IsApproxEqual(startpoint.Y, endpoint.Y, 0.01)
    Dim bIscontinueX As Boolean = DotNetHelpers.Utils.IsApproxEqual(startpoint.X, endpoint.X, 0.01)
    If bIscontinueY Then
      If bIscontinueX Then
        Return True
      End If
    End If
    Return False

  End Function


  ''' <summary>
  ''' Normalises the direction from startpoint to endpoint and reports an incline when its vertical
  ''' component and at least one horizontal component both exceed tol. Example: the direction
  ''' (1,0,1) normalises to about (0.707,0,0.707), so tol 0.1 gives True, while a flat (1,0,0) or
  ''' plumb (0,0,1) direction gives False. Equal points divide zero by zero and produce NaN, and
  ''' every comparison with NaN is False.
  ''' </summary>
  Shared Function IsIncline(ByVal startpoint As XYZ, endpoint As XYZ, ByVal tol As Double) As Boolean
    Dim n As New XYZ(endpoint.X - startpoint.X, endpoint.Y - startpoint.Y, endpoint.Z - startpoint.Z)
    Dim x As Double = System.Math.Abs(n.X / (System.Math.Sqrt(System.Math.Pow(n.X, 2) + System.Math.Pow(n.Y, 2) + System.Math.Pow(n.Z, 2))))
    Dim y As Double = System.Math.Abs(n.Y / (System.Math.Sqrt(System.Math.Pow(n.X, 2) + System.Math.Pow(n.Y, 2) + System.Math.Pow(n.Z, 2))))
    Dim z As Double = System.Math.Abs(n.Z / (System.Math.Sqrt(System.Math.Pow(n.X, 2) + System.Math.Pow(n.Y, 2) + System.Math.Pow(n.Z, 2))))
    If z > tol AndAlso (x > tol OrElse y > tol) Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Same X and Y test as the two-argument overload, with a tolerance chosen by the caller.
  ''' </summary>
  Public Shared Function IsVertical(startpoint As Autodesk.Revit.DB.XYZ, endpoint As Autodesk.Revit.DB.XYZ, tol As Double) As Boolean
    Dim bIscontinueY As Boolean = DotNetHelpers.Utils.IsApproxEqual(startpoint.Y, endpoint.Y, tol)
    Dim bIscontinueX As Boolean = DotNetHelpers.Utils.IsApproxEqual(startpoint.X, endpoint.X, tol)
    If bIscontinueY And bIscontinueX Then
      Return True
    End If
    Return False
  End Function


  ' Purpose    : Vector RTheta
  ' Context    : Revit
  ' Inputs     : Two points,Angle.
  ' Returns    : vector length
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function VectorRTheta(startpoint As Autodesk.Revit.DB.XYZ, endpoint As Autodesk.Revit.DB.XYZ, ByRef angle As Double) As Double


    ' Returns the plan length from startpoint to endpoint and sets angle to the plan bearing from
    ' the +X axis, counter-clockwise in radians, in the range 0 up to but not including 2π. Z is
    ' ignored. Example: a step of (-1, 1) gives r = √2, returned as 1.414214, and angle π - π/4 =
    ' 3π/4. When the points share X and Y, r is 0, the ratio is NaN, and Math.Asin returns NaN
    ' without throwing, so angle comes back NaN with length 0.
    Dim uv As New Autodesk.Revit.DB.UV(endpoint.X - startpoint.X, endpoint.Y - startpoint.Y)
    Dim r As Double = Math.Sqrt((Math.Pow(uv.U, 2)) + (Math.Pow(uv.V, 2)))
    Try
      angle = Math.Asin(Math.Abs(uv.V) / r)
    Catch ex As Exception
      angle = 0
    End Try
    ' Asin of |V|/r gives the angle inside its quadrant, from 0 to π/2, and these branches move it
    ' into the right quadrant. Example: (1,-1) gives 2π - π/4 = 7π/4, and (0,-1) falls to the
    ' third branch, giving π + π/2.
    If uv.U >= 0 And uv.V >= 0 Then
      angle = angle
    ElseIf uv.U < 0 And uv.V >= 0 Then
      angle = Math.PI - angle
    ElseIf uv.U <= 0 And uv.V < 0 Then
      angle = Math.PI + angle
    Else
      angle = Math.PI * 2 - angle
    End If

    ' The length is rounded to RoundPrecision places.
    Return Math.Round(r, RoundPrecision)
  End Function


  ' Purpose    : Create GridLine Line
  ' Context    : Revit
  ' Inputs     : .
  ' Returns    : Grid
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function CreateGridLine_Line(ByRef X As Double, ByRef Y As Double, ByRef len As Double, ByRef theta As Double, ByRef revitObj As Autodesk.Revit.UI.UIApplication, ByRef gsaObj As Pellenex.Gsa.DotNetHelpers.GsaComUtil) As Autodesk.Revit.DB.Grid
    ' grid line equations wrt origin line.
    '--------------------------------------
    Dim x_e As Double = X + len * (Math.Cos(theta))
    ' The end point is the start moved len along bearing theta, in radians from +X, which inverts
    ' VectorRTheta. Both points are then multiplied by gsaObj.m_cfLength. Example: X=0, Y=0, len=5
    ' and theta=0 give an end at (5,0) before scaling.
    Dim y_e As Double = Y + len * (Math.Sin(theta))

    Dim startPnt As New XYZ(X, Y, 0)
    Dim endPnt As New XYZ(x_e, y_e, 0)
    startPnt *= gsaObj.m_cfLength
    endPnt *= gsaObj.m_cfLength
    ' Any failure while creating the line or the grid returns Nothing. This includes a line too
    ' short for NewLineBound, as when len is 0.
    Try
      ' Creating grid lines
      '--------------------
      Dim pLine As Autodesk.Revit.DB.Line = revitObj.Application.Create.NewLineBound(startPnt, endPnt)
      Dim pGrid As Autodesk.Revit.DB.Grid = revitObj.ActiveUIDocument.Document.Create.NewGrid(pLine)
      Return pGrid
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ' Purpose    : Create GridLine Arc
  ' Context    : Revit
  ' Inputs     : .
  ' Returns    : Grid
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function CreateGridLine_Arc(ByRef X_center As Double, ByRef Y_center As Double, ByRef theta1 As Double, ByRef theta2 As Double, ByRef radius As Double, ByRef revitObj As Autodesk.Revit.UI.UIApplication, ByRef gsaObj As Pellenex.Gsa.DotNetHelpers.GsaComUtil) As Autodesk.Revit.DB.Grid
    ' Builds an arc grid through three points on the circle: theta1 gives the start, theta2 the
    ' end, and their average the middle, all multiplied by gsaObj.m_cfLength. Any failure returns
    ' Nothing.
    Dim midTheta As Double
    ' coordinates (x_L, x_R)
    '==================================
    ' coordinates of the arc end points
    '==================================
    Dim x_R As Double = X_center + radius * (Math.Cos(theta1))
    Dim y_R As Double = Y_center + radius * (Math.Sin(theta1))
    Dim midX As Double
    Dim X_L As Double = X_center + radius * (Math.Cos(theta2))
    Dim y_L As Double = Y_center + radius * (Math.Sin(theta2))
    Dim startPnt As New XYZ(x_R, y_R, 0)
    startPnt *= gsaObj.m_cfLength
    Dim endPnt As New XYZ(X_L, y_L, 0)
    endPnt *= gsaObj.m_cfLength

    ' The middle point makes the arc run from theta1 to theta2 through (theta1+theta2)/2. Example:
    ' theta1 0 and theta2 π give the half circle through (X_center, Y_center+radius).
    midTheta = (theta2 + theta1) / 2
    midX = X_center + radius * (Math.Cos(midTheta))
    Dim midY As Double = Y_center + radius * (Math.Sin(midTheta))
    Dim midPnt As New XYZ(midX, midY, 0)
    midPnt *= gsaObj.m_cfLength

    Try
      Dim pCurve As Autodesk.Revit.DB.Curve = revitObj.Application.Create.NewArc(startPnt, endPnt, midPnt)
      Dim pGrid As Autodesk.Revit.DB.Grid = revitObj.ActiveUIDocument.Document.Create.NewGrid(pCurve)
      Return pGrid
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ' Purpose    : Are Category Same
  ' Context    : Revit
  ' Inputs     : category enum, revit, element category
  ' Returns    : true/false
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function AreCategorySame(ByVal catenum As Autodesk.Revit.DB.BuiltInCategory, ByRef revitObj As Autodesk.Revit.UI.UIApplication, ByRef element_category As Category) As Boolean

    ' Matches by category id, not by name. Object.Equals defers to ElementId.Equals, so two
    ' separate ElementId objects with the same value compare as equal.
    Dim cat As Autodesk.Revit.DB.Category = revitObj.ActiveUIDocument.Document.Settings.Categories.Item(catenum)
    If Object.Equals(element_category.Id, cat.Id) Then
      Return True
    End If
    Return False
  End Function

  ' Purpose    : Vertical Column Orientation
  ' Context    : Revit
  ' Inputs     : FamilyInstance, Angle, Revit
  ' Returns    : Success
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function UpdateVerticalColumnOrientation(ByRef familyComponent As FamilyInstance, ByRef dBeta As Double, ByRef Rvtapp As Autodesk.Revit.UI.UIApplication) As Boolean
    ' When Revit does not consider the column as SLANTED the Location is of type LocationPoint
    ' so the way that we have to update its orientation is to use the "RotationTo" function.
    Dim placement As Location = familyComponent.Location
    Dim lpoint As LocationPoint = Nothing
    If TypeOf placement Is LocationPoint Then

      lpoint = DirectCast(placement, LocationPoint)
    End If
    ' The instance must have a point location. If it does not, lpoint stays Nothing and this line
    ' throws. UpdateImpotrOrientation only calls this method for columns that are not slanted.
    Dim origin As XYZ = lpoint.Point ' get the insertion point location
    Dim angle As Double = lpoint.Rotation ' gets the current angle.

    ' dBeta is in degrees and gives an absolute target rotation, so the rotation applied is target
    ' minus current. Example: current rotation π/2 and dBeta 180 rotate by π/2, ending at π. The
    ' result is True only when a rotation was attempted and Rotate succeeded.
    Dim newAngle As Double = dBeta * Math.PI / 180

    If DotNetHelpers.Utils.IsApproxEqual(newAngle, angle, 0.01) = False Then

      Dim axis As New XYZ(0, 0, 1) ' axis does not depend on the plan view. This axis is the Z axis for the model
      newAngle -= angle
      ' The axis runs from the insertion point one unit straight up, so the column turns about its
      ' own vertical line.
      Dim line As Line = Rvtapp.Application.Create.NewLineBound(origin, origin + axis)
      Dim bResult As Boolean = lpoint.Rotate(line, newAngle)
      Return bResult
    End If
    Return False
  End Function
  ' Purpose    : Update Orientation
  ' Context    : Revit
  ' Inputs     : Parameter, Angle
  ' Returns    : Success
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function UpdateOrientation(ByRef oParam As Autodesk.Revit.DB.Parameter, ByRef dBeta As Double) As Boolean
    ' Writes dBeta, converted from degrees to radians, into an angle parameter when it differs
    ' from the current value by more than 0.01 and the parameter is writable. Example: dBeta 90
    ' writes about 1.5708. The result is True only when a value was written. An unchanged value, a
    ' read-only parameter, a Nothing parameter or any exception gives False.
    Try
      Dim newAngle As Double = dBeta * Math.PI / 180 ' based on the angle from the Sofistik .StB file
      Dim value As Double = oParam.AsDouble ' gets the current value from the parameter
      If DotNetHelpers.Utils.IsApproxEqual(newAngle, value, 0.01) = False Then
        If (oParam.IsReadOnly.Equals(False)) Then
          oParam.[Set](newAngle) ' updates the value back to the parameter.
          Return True
        Else
          Return False
        End If

      End If
    Catch ex As Exception
    End Try

    Return False
  End Function

  ' we get the angle from the STB file and update the existing parameters(parameter) in the element according to the case.

  Shared Function UpdateImpotrOrientation(ByRef Rvtapp As Autodesk.Revit.UI.UIApplication, ByRef Instance As Autodesk.Revit.DB.FamilyInstance, ByRef dBeta As Double) As Boolean
    ' Sends an angle in degrees to the right mechanism. Beams, braces and slanted columns store it
    ' in STRUCTURAL_BEND_DIR_ANGLE, while other columns are rotated about their insertion point
    ' after 90 is added to the angle. Other structural types, a Nothing instance and any exception
    ' give False.
    Try
      If Instance IsNot Nothing Then
        Dim oParameter As Parameter = Instance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
        If StructuralType.Beam = Instance.StructuralType Or StructuralType.Brace = Instance.StructuralType Then
          Return UpdateOrientation(oParameter, dBeta)
        ElseIf StructuralType.Column = Instance.StructuralType Then

          If Instance.IsSlantedColumn Then
            Return UpdateOrientation(oParameter, dBeta)
          Else
            ' dBeta is ByRef, so the caller's value also rises by 90. OrientationAngle subtracts
            ' the same 90 when it reads a vertical column back, so a round trip returns the
            ' original angle.
            dBeta = dBeta + 90
            Return UpdateVerticalColumnOrientation(Instance, dBeta, Rvtapp)

          End If
        End If
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' True for any instance placed by a point rather than a curve, whatever its structural type.
  ''' </summary>
  Shared Function VerticalColumn(ByRef Instance As Autodesk.Revit.DB.FamilyInstance) As Boolean
    Dim placement As Location = Instance.Location
    If TypeOf placement Is LocationPoint Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Reads back, in degrees, the angle that UpdateImpotrOrientation writes. Beams, braces and
  ''' slanted columns use the bend-direction parameter. Other columns use their point rotation minus
  ''' 90. Missing data, a Nothing instance or any exception gives 0.
  ''' </summary>
  Shared Function OrientationAngle(ByRef Instance As Autodesk.Revit.DB.FamilyInstance) As Double
    Dim dAngle As Double = 0
    Try
      If Instance IsNot Nothing Then
        Dim oParameter As Parameter = Instance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
        If StructuralType.Beam = Instance.StructuralType Or StructuralType.Brace = Instance.StructuralType Then
          If oParameter IsNot Nothing Then
            dAngle = oParameter.AsDouble * 180 / Math.PI
          End If
        ElseIf StructuralType.Column = Instance.StructuralType Then
          If Instance.IsSlantedColumn Then
            If oParameter IsNot Nothing Then
              dAngle = oParameter.AsDouble * 180 / Math.PI
            End If
          Else
            Dim placement As Location = Instance.Location
            Dim lpoint As LocationPoint = Nothing
            If TypeOf placement Is LocationPoint Then
              lpoint = DirectCast(placement, LocationPoint)
            End If
            If lpoint IsNot Nothing Then
              ' Example: a vertical column with rotation π reads as 180 - 90 = 90.
              dAngle = lpoint.Rotation * 180 / Math.PI - 90
            End If

          End If
        End If
      End If
    Catch ex As Exception
    End Try
    Return dAngle
  End Function

  ''' <summary>
  ''' Sets the analytical start and end offsets only when either current offset is 0.001 or more
  ''' away from the requested one, and returns True when it wrote them. An instance without an
  ''' analytical model, or a Nothing offset, throws inside the Try and gives False.
  ''' </summary>
  Shared Function UpdateImpotrOffSet(ByRef Instance As Autodesk.Revit.DB.FamilyInstance, startOffset As XYZ, endOffset As XYZ) As Boolean
    Try
      If Instance IsNot Nothing Then
        Dim model As AnalyticalModel = Instance.GetAnalyticalModel
        Dim dToStartOffset As XYZ = model.GetOffset(AnalyticalElementSelector.StartOrBase)
        Dim dToEndOffset As XYZ = model.GetOffset(AnalyticalElementSelector.EndOrTop)
        If (Not CompareXYZ(dToStartOffset, startOffset, 0.001)) OrElse (Not CompareXYZ(dToEndOffset, endOffset, 0.001)) Then

          ' Both ends are written together even when only one differs, so the pair always matches
          ' what was requested.
          Instance.GetAnalyticalModel.SetOffset(AnalyticalElementSelector.StartOrBase, startOffset)
          Instance.GetAnalyticalModel.SetOffset(AnalyticalElementSelector.EndOrTop, endOffset)
          Return True
        End If

      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Opposite test to UpdateImpotrOffSet: True only when both current offsets lie within 0.001 of
  ''' the given ones. No analytical model, a Nothing offset or any exception gives False.
  ''' </summary>
  Shared Function CompareOffSet(ByRef Instance As Autodesk.Revit.DB.FamilyInstance, startOffset As XYZ, endOffset As XYZ) As Boolean

    Try

      If Instance IsNot Nothing Then

        Dim dToStartOffset As XYZ = Instance.GetAnalyticalModel().GetOffset(AnalyticalElementSelector.StartOrBase)
        Dim dToEndOffset As XYZ = Instance.GetAnalyticalModel().GetOffset(AnalyticalElementSelector.EndOrTop)
        If (CompareXYZ(dToStartOffset, startOffset, 0.001)) AndAlso (CompareXYZ(dToEndOffset, endOffset, 0.001)) Then
          Return True
        End If

      End If
    Catch ex As Exception
    End Try


    Return False
  End Function

#Region "Release"

  ''' <summary>
  ''' Maps one release code character to a parameter value: 'P' or 'R' gives 1, and anything else,
  ''' including 'F', gives 0. With the default binary comparison the match is case-sensitive, so 'r'
  ''' gives 0.
  ''' </summary>
  Shared Function ReleaseValue(ByRef c As Char) As Integer

    Select Case c
      Case "P", "R" : Return 1
      Case Else : Return 0
    End Select

  End Function

  Shared Sub ImportRelease(ByRef framing As Autodesk.Revit.DB.FamilyInstance, ByRef sRelease0 As String, ByRef sRelease1 As String)
    Try

      Dim cParameter As Autodesk.Revit.DB.Parameter = Nothing
      Dim iValue As Integer
      Dim iType As Integer

      ' Both codes must be exactly three characters long, or nothing is written. A Nothing code
      ' throws on Length, and the exception is swallowed.
      If (sRelease0.Length() = 3) And (sRelease1.Length() = 3) Then
        iType = 0
        'Fix=0
        iValue = 3
        'Any value =3


        ' Parameter Start Release Z
        '--------------------------
        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Z_START)
        ' sRelease0 holds the start releases and sRelease1 the end ones. Character 0 drives the Z
        ' release, character 1 drives Y, and character 2 drives X. Example: "RFF" sets Z to 1 and
        ' sets Y and X to 0.
        If cParameter IsNot Nothing Then
          ' The start release type is written again before each start direction, and the end
          ' release type before each end direction. Each step runs only when its own direction
          ' parameter exists on the analytical model.
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_I).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Z_START).[Set](ReleaseValue(sRelease0(0)))
        End If

        ' Parameter Start Release Y
        ' -------------------------
        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Y_START)
        If cParameter IsNot Nothing Then
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_I).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Y_START).[Set](ReleaseValue(sRelease0(1)))
        End If

        ' Parameter Start Release X
        ' -------------------------
        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_X_START)
        If cParameter IsNot Nothing Then
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_I).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_X_START).[Set](ReleaseValue(sRelease0(2)))
        End If

        ' Parameter End Release Z
        ' -----------------------
        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Z_END)
        ' End releases read sRelease1 in the same Z, Y, X character order used for the start.
        If cParameter IsNot Nothing Then
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_J).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Z_END).[Set](ReleaseValue(sRelease1(0)))
        End If

        ' Parameter end Release Y
        '------------------------

        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Y_END)
        If cParameter IsNot Nothing Then
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_J).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_Y_END).[Set](ReleaseValue(sRelease1(1)))
        End If

        ' Parameter End Release X
        ' -----------------------

        cParameter = framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_X_END)
        If cParameter IsNot Nothing Then
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_TYPE_J).[Set](iValue)
          framing.GetAnalyticalModel().Parameter(BuiltInParameter.RELEASE_ROTATION_X_END).[Set](ReleaseValue(sRelease1(2)))
        End If

      End If

    Catch ex As Exception
    End Try
  End Sub
#End Region
#Region "Family Instance"
  ' Purpose    : Create Family Instance
  ' Context    : Revit
  ' Inputs     : 
  ' Returns    : Family Instance
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function CreateFamilyInstance_Framing(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, ByRef symbol As FamilySymbol, ByRef type As Autodesk.Revit.DB.Structure.StructuralType, ByRef m_mapLevels As SortedList(Of Double, String), ByRef pStart As XYZ, ByRef pEnd As XYZ, ByRef dBeta As Double, bNoOffset As Boolean, ByRef pStartOffset As XYZ, ByRef pEndOffset As XYZ, Optional bCurve As Boolean = False, Optional pMid As Autodesk.Revit.DB.XYZ = Nothing) As Autodesk.Revit.DB.FamilyInstance

    ' Places a beam, brace or column of the given type along a line from pStart to pEnd, or along
    ' an arc through pMid when bCurve is True, hosted on the level GetNearestLevel picks for
    ' pStart. It then rewrites the levels and end elevation offsets so the ends sit at pStart.Z
    ' and pEnd.Z. It sets the bend angle from dBeta unless the member is vertical, and applies the
    ' analytical offsets to beams. m_mapLevels must not be empty.
    Dim elevation As Double = pStart.Z
    Dim sLevel As Level = GetNearestLevel(elevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)
    Dim eLevelElevation As Double = pEnd.Z
    Dim eLevel As Level = GetNearestLevel(eLevelElevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)


    Dim curve As Autodesk.Revit.DB.Curve = Nothing
    Dim myframing As Autodesk.Revit.DB.FamilyInstance = Nothing
    ' Check whether needd tp create the Arc.


    If bCurve Then
      ' NewArc takes the two ends and a point on the arc, so pMid must be supplied and must lie on
      ' the intended arc whenever bCurve is True.
      curve = m_revitObj.Application.Create.NewArc(pStart, pEnd, pMid)
    Else

      curve = m_revitObj.Application.Create.NewLineBound(pStart, pEnd)
    End If

    ' The instance is hosted on the start end's level. The end level and both end elevations are
    ' set afterwards from pStart and pEnd.
    myframing = m_revitObj.ActiveUIDocument.Document.Create.NewFamilyInstance(curve, symbol, sLevel, type)


    If myframing IsNot Nothing Then

      ' This block checks the structural type Revit gave the new instance, while the column block
      ' and the offset step below check the type that was requested.
      If myframing.StructuralType = StructuralType.Beam Then

        Dim cReferenceLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
        If cReferenceLevel IsNot Nothing AndAlso Not cReferenceLevel.IsReadOnly Then
          cReferenceLevel.[Set](sLevel.Id)
        End If
        Dim cStartOffsetValue As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION)
        Dim cEndOffsetValue As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION)
        Dim cEndLevelId As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
        If cEndLevelId IsNot Nothing AndAlso Not cEndLevelId.IsReadOnly Then
          cEndLevelId.[Set](eLevel.Id)
        End If

        If cStartOffsetValue IsNot Nothing Then
          ' Each end elevation is stored relative to its own level. With keys 0 and 10, a pStart.Z
          ' of 12 sits on level 10 with offset 2, and a pEnd.Z of 15 sits on level 10 with offset
          ' 5.
          cStartOffsetValue.[Set](pStart.Z - sLevel.Elevation)
        End If
        If cEndOffsetValue IsNot Nothing Then
          cEndOffsetValue.[Set](pEnd.Z - eLevel.Elevation)
        End If
      End If

      If StructuralType.Column = type Then
        ' For a column, the start level becomes the reference level, and the top elevation is
        ' measured from the end level.
        Dim cOldLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
        If cOldLevel IsNot Nothing AndAlso Not cOldLevel.IsReadOnly Then
          cOldLevel.[Set](sLevel.Id)
        End If
        Dim cNewTopOffsetParam As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_COLUMN_TOP_ELEVATION)
        Dim cNewTopLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)

        If cNewTopOffsetParam IsNot Nothing Then
          cNewTopOffsetParam.[Set](pEnd.Z - eLevel.Elevation)
        End If
        If cNewTopLevel IsNot Nothing Then
          cNewTopLevel.[Set](eLevel.Id)
        End If
      End If
      Dim cOrientation As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
      If cOrientation IsNot Nothing Then
        ' The bend angle is left alone for a member whose ends share X and Y within 0.01.
        If Not IsVertical(pStart, pEnd) Then
          UpdateOrientation(cOrientation, dBeta)
        End If
      End If

      ' Offsets are applied only to beams and only when bNoOffset is False. UpdateImpotrOffSet
      ' skips the write when the offsets already match.
      If StructuralType.Beam = type AndAlso bNoOffset = False Then
        UpdateImpotrOffSet(myframing, pStartOffset, pEndOffset)
      End If

    End If

    Return myframing
  End Function
  ' Purpose    : Create Family Instance
  ' Context    : Revit
  ' Inputs     : 
  ' Returns    : Family Instance
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function CreateFamilyInstance_Column(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, ByRef symbol As FamilySymbol, ByRef m_mapLevels As SortedList(Of Double, String), ByRef pStart As XYZ, ByRef pEnd As XYZ, ByRef dbeta As Double, bNoOffset As Boolean, ByRef pStartOffset As XYZ, ByRef pEndOffset As XYZ, Optional bCurve As Boolean = False, Optional pMid As Autodesk.Revit.DB.XYZ = Nothing) As Autodesk.Revit.DB.FamilyInstance


    ' Places a structural column from pStart to pEnd, on the levels GetNearestLevel picks for each
    ' end. A pair that IsVertical accepts is placed as a point column. Any other pair is placed
    ' along the curve, with SLANTED_COLUMN_TYPE_PARAM set to 2 when it exists. Base and top levels
    ' and offsets are then rewritten so the column spans pStart.Z to pEnd.Z. Orientation comes
    ' from dbeta, and offsets are applied unless bNoOffset is set.
    Dim elevation As Double = pStart.Z

    Dim sLevel As Level = GetNearestLevel(elevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)
    Dim eLevelElevation As Double = pEnd.Z
    Dim eLevel As Level = GetNearestLevel(eLevelElevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)


    ' A point column is placed at its base level's elevation. The base offset written below then
    ' lifts it to pStart.Z.
    Dim myFrCoord As New XYZ(pStart.X, pStart.Y, sLevel.Elevation)
    Dim curve As Autodesk.Revit.DB.Curve = Nothing
    Dim myframing As Autodesk.Revit.DB.FamilyInstance = Nothing


    If bCurve Then
      curve = m_revitObj.Application.Create.NewArc(pStart, pEnd, pMid)
    Else

      ' The curve is built even for a vertical column, where it serves later as the axis about
      ' which the point column is rotated.
      curve = m_revitObj.Application.Create.NewLineBound(pStart, pEnd)
    End If


    ' Check whether need to create the Arc.

    If (IsVertical(pStart, pEnd)) Then
      ' The point column is hosted on the base level, and its height comes from the top level and
      ' offsets set after this branch.
      myframing = m_revitObj.ActiveUIDocument.Document.Create.NewFamilyInstance(myFrCoord, symbol, sLevel, StructuralType.Column)
      Dim cOldLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
      If cOldLevel IsNot Nothing AndAlso cOldLevel.IsReadOnly = False Then

        cOldLevel.[Set](sLevel.Id)


      End If
    Else

      myframing = m_revitObj.ActiveUIDocument.Document.Create.NewFamilyInstance(curve, symbol, sLevel, StructuralType.Column)
      Dim cOldLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
      If cOldLevel IsNot Nothing AndAlso Not cOldLevel.IsReadOnly Then
        cOldLevel.[Set](sLevel.Id)
      End If

      Dim cSlantedType As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM)
      If cSlantedType IsNot Nothing Then
        cSlantedType.[Set](2)
      End If

    End If
    If myframing IsNot Nothing Then

      Dim cNewTopLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)
      If cNewTopLevel IsNot Nothing Then
        cNewTopLevel.[Set](eLevel.Id)
      End If

      Dim cNewBaseLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
      If cNewBaseLevel IsNot Nothing Then
        cNewBaseLevel.[Set](sLevel.Id)
      End If

      Dim cNewBaseOffsetParam As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)
      Dim cNewTopOffsetParam As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)
      If cNewBaseOffsetParam IsNot Nothing Then
        ' Offsets are relative to the chosen levels. With levels at 0 and 10, a pStart.Z of 1
        ' gives base level 0 with offset 1, and a pEnd.Z of 13 gives top level 10 with offset 3.
        cNewBaseOffsetParam.[Set](pStart.Z - sLevel.Elevation)
      End If
      If cNewTopOffsetParam IsNot Nothing Then
        cNewTopOffsetParam.[Set](pEnd.Z - eLevel.Elevation)
      End If

      ' IsSlantedColumn is read from the created instance, so which orientation path runs depends
      ' on how Revit placed the column, not on the earlier vertical test.
      If myframing.IsSlantedColumn Then
        Dim cOrientation As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
        If cOrientation IsNot Nothing Then

          UpdateOrientation(cOrientation, dbeta)
        End If
      Else

        Dim placement As Location = myframing.Location
        If placement IsNot Nothing Then
          Try

            ' DirectCast throws when the location is a curve, and the empty Catch then leaves the
            ' column unrotated.
            Dim lpoint As LocationPoint = DirectCast(placement, LocationPoint)

            If lpoint IsNot Nothing Then
              Dim dCurrentAngle As Double = lpoint.Rotation

              ' The rotation is absolute: dbeta plus 90 degrees, in radians, less the current
              ' rotation, which matches the 90 that OrientationAngle subtracts. Example: dbeta 0
              ' with current rotation 0 rotates by π/2.
              Dim dNewAngle As Double = (dbeta + 90) * Math.PI / 180
              dNewAngle = dNewAngle - dCurrentAngle
              lpoint.Rotate(DirectCast(curve, Line), dNewAngle)

            End If
          Catch ex As Exception
          End Try
        End If

      End If

      ' Unlike the framing function, this applies offsets to every column whenever bNoOffset is
      ' False.
      If bNoOffset = False Then
        UpdateImpotrOffSet(myframing, pStartOffset, pEndOffset)
      End If

    End If

    Return myframing
  End Function
  ' Purpose    : Create Family Instance
  ' Context    : Revit
  ' Inputs     : 
  ' Returns    : Family Instance
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :

  Shared Function CreateFamilyInstance_Column(bIsVert As Boolean, ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, ByRef symbol As FamilySymbol, ByRef m_mapLevels As SortedList(Of Double, String), ByRef pStart As XYZ, ByRef pEnd As XYZ, ByRef dbeta As Double, bNoOffset As Boolean, ByRef pStartOffset As XYZ, ByRef pEndOffset As XYZ, Optional bCurve As Boolean = False, Optional pMid As Autodesk.Revit.DB.XYZ = Nothing) As Autodesk.Revit.DB.FamilyInstance


    ' Same steps as the overload above, except that the caller decides through bIsVert whether to
    ' place a point column, instead of the fixed 0.01 IsVertical test.
    Dim elevation As Double = pStart.Z
    Dim sLevel As Level = GetNearestLevel(elevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)
    Dim eLevelElevation As Double = pEnd.Z
    Dim eLevel As Level = GetNearestLevel(eLevelElevation, m_revitObj.ActiveUIDocument.Document, m_mapLevels)


    Dim myFrCoord As New XYZ(pStart.X, pStart.Y, sLevel.Elevation)
    Dim curve As Autodesk.Revit.DB.Curve = Nothing
    Dim myframing As Autodesk.Revit.DB.FamilyInstance = Nothing
    If bCurve Then
      curve = m_revitObj.Application.Create.NewArc(pStart, pEnd, pMid)
    Else

      curve = m_revitObj.Application.Create.NewLineBound(pStart, pEnd)
    End If

    ' Check whether need to create the Arc.

    If (bIsVert) Then

      ' With bIsVert True, the column is placed at pStart's X and Y on the base level, and the
      ' curve is kept only for the later rotation.
      myframing = m_revitObj.ActiveUIDocument.Document.Create.NewFamilyInstance(myFrCoord, symbol, sLevel, StructuralType.Column)
      Dim cOldLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
      If cOldLevel IsNot Nothing Then
        If Not cOldLevel.IsReadOnly Then
          cOldLevel.[Set](sLevel.Id)
        End If
      End If
    Else
      myframing = m_revitObj.ActiveUIDocument.Document.Create.NewFamilyInstance(curve, symbol, sLevel, StructuralType.Column)
      Dim cOldLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
      If cOldLevel IsNot Nothing AndAlso Not cOldLevel.IsReadOnly Then
        cOldLevel.[Set](sLevel.Id)
      End If
      Dim cSlantedType As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM)
      If cSlantedType IsNot Nothing Then
        cSlantedType.[Set](2)
      End If

    End If
    If myframing IsNot Nothing Then


      Dim cNewTopLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)
      If cNewTopLevel IsNot Nothing Then
        cNewTopLevel.[Set](eLevel.Id)
      End If

      Dim cNewBaseLevel As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
      If cNewBaseLevel IsNot Nothing Then
        cNewBaseLevel.[Set](sLevel.Id)
      End If

      Dim cNewBaseOffsetParam As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)
      Dim cNewTopOffsetParam As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)
      If cNewBaseOffsetParam IsNot Nothing Then
        cNewBaseOffsetParam.[Set](pStart.Z - sLevel.Elevation)
      End If
      If cNewTopOffsetParam IsNot Nothing Then
        cNewTopOffsetParam.[Set](pEnd.Z - eLevel.Elevation)

      End If

      If myframing.IsSlantedColumn Then
        Dim cOrientation As Autodesk.Revit.DB.Parameter = myframing.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
        If cOrientation IsNot Nothing Then
          UpdateOrientation(cOrientation, dbeta)
        End If
      Else
        Dim placement As Location = myframing.Location
        If placement IsNot Nothing Then
          Try

            Dim lpoint As LocationPoint = DirectCast(placement, LocationPoint)

            If lpoint IsNot Nothing Then
              Dim dCurrentAngle As Double = lpoint.Rotation

              Dim dNewAngle As Double = (dbeta + 90) * Math.PI / 180
              dNewAngle = dNewAngle - dCurrentAngle
              lpoint.Rotate(DirectCast(curve, Line), dNewAngle)

            End If
          Catch ex As Exception
          End Try
        End If
      End If


      If bNoOffset = False Then
        UpdateImpotrOffSet(myframing, pStartOffset, pEndOffset)
      End If

    End If

    Return myframing
  End Function


  ''' <summary>
  ''' Normalises a key: each '%' becomes a space, every '.' is removed, and the ends are trimmed.
  ''' Example: ' UB%305.5 ' gives 'UB 3055'. Nothing is returned unchanged.
  ''' </summary>
  Public Shared Function FormatMapKey(StrIn As String) As String

    If StrIn Is Nothing Then Return StrIn
    StrIn = StrIn.Replace("%", " ")
    StrIn = StrIn.Replace(".", "")
    StrIn = StrIn.Trim()

    Return StrIn

  End Function

  ''' <summary>
  ''' Binds the framing-category text parameters under group 'GSAParameter_Framing': the element
  ''' reference or the member reference, chosen by bEle, then section name, description, reference,
  ''' unique id and Explicit. The last two arguments are CreateSharedParameter's Visible and Enable
  ''' flags, so the unique id and Explicit parameters are created hidden.
  ''' </summary>
  Shared Sub CreateSharedParameterFraming(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, bEle As Boolean)
    If bEle Then
      CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Element_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Element_Reference_F),
                            True, False)
    Else
      CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Member_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Member_Reference_F), _
              True, False)

    End If

    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Name_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Name_F),
                          True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Description_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Description_F), _
               True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Reference_F), _
              True, False)

    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_UniqueID_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_UniqueID_F), _
                False, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.Explicit_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.Explicit_F), _
     False, True)

  End Sub

  ''' <summary>
  ''' Column counterpart of CreateSharedParameterFraming. It uses the _C members, group
  ''' 'GSAParameter_Column' and the structural columns category, with the same visibility choices.
  ''' </summary>
  Shared Sub CreateSharedParameterColumn(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, bEle As Boolean)

    If bEle Then
      CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Element_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Element_Reference_C),
                              True, False)
    Else
      CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Member_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Member_Reference_C), _
              True, False)

    End If

    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Name_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Name_C),
                          True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Description_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Description_C), _
               True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Reference_C), _
              True, False)

    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_UniqueID_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_UniqueID_C), _
                False, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.Explicit_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.Explicit_C), _
     False, True)

  End Sub

  ''' <summary>
  ''' Binds the hidden grid-line id parameter to the grids category under group 'GSAParameter_Grid'.
  ''' </summary>
  Shared Sub CreateSharedParameterGridLine(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication)

    CreateSharedParameter(m_revitObj, "GSAParameter_Grid", GSAParameter.GSA_Grid_Line, BuiltInCategory.OST_Grids, True, GetUIDFromParameter(GSAParameter.GSA_Grid_Line),
                            False, False)


  End Sub

  ''' <summary>
  ''' Binds the hidden grid-plane id parameter to the levels category, so level elements carry it,
  ''' under group 'GSAParameter_Plane'.
  ''' </summary>
  Shared Sub CreateSharedParameterGridPlane(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication)

    CreateSharedParameter(m_revitObj, "GSAParameter_Plane", GSAParameter.GSA_Grid_Plane, BuiltInCategory.OST_Levels, True, GetUIDFromParameter(GSAParameter.GSA_Grid_Plane),
                            False, False)


  End Sub

  ''' <summary>
  ''' Creates in one pass every parameter the separate routines create: framing and column
  ''' references chosen by bEle, the section fields for both categories, and the grid and plane ids.
  ''' Here the grid and plane parameters are passed Enable True, while their Visible flag matches
  ''' the separate routines.
  ''' </summary>
  Shared Sub CreateSharedParameter(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, bEle As Boolean)
    If bEle Then
      CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Element_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Element_Reference_F),
                                        True, False)
      CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Element_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Element_Reference_C),
                             True, False)
    Else
      CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Member_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Member_Reference_F), _
              True, False)
      CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Member_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Member_Reference_C), _
               True, False)
    End If

    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Name_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Name_F),
                          True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Description_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Description_F), _
               True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_Reference_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_Reference_F), _
              True, False)

    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.GSA_Section_UniqueID_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.GSA_Section_UniqueID_F), _
                False, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Framing", GSAParameter.Explicit_F, BuiltInCategory.OST_StructuralFraming, True, GetUIDFromParameter(GSAParameter.Explicit_F), _
     False, True)

    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Name_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Name_C),
                          True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Description_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Description_C), _
               True, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_Reference_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_Reference_C), _
              True, False)

    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.GSA_Section_UniqueID_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.GSA_Section_UniqueID_C), _
                False, True)
    CreateSharedParameter(m_revitObj, "GSAParameter_Column", GSAParameter.Explicit_C, BuiltInCategory.OST_StructuralColumns, True, GetUIDFromParameter(GSAParameter.Explicit_C), _
     False, True)

    CreateSharedParameter(m_revitObj, "GSAParameter_Grid", GSAParameter.GSA_Grid_Line, BuiltInCategory.OST_Grids, True, GetUIDFromParameter(GSAParameter.GSA_Grid_Line),
                           False, True)

    CreateSharedParameter(m_revitObj, "GSAParameter_Plane", GSAParameter.GSA_Grid_Plane, BuiltInCategory.OST_Levels, True, GetUIDFromParameter(GSAParameter.GSA_Grid_Plane),
                           False, True)
  End Sub



  ' Purpose    : Create Shared Parameter
  ' Context    : Revit
  ' Inputs     : .
  ' Returns    : success
  ' Notes      : 
  ' Assumptions: 
  ' Revisions  : 
  '              Date       By      Reason
  ' Change No. :
  Shared Function CreateSharedParameter(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, ByRef DefGroupName As String, pPram As GSAParameter, cCategory As BuiltInCategory, ByRef bDelIfExist As Boolean, ByRef strGuid As Guid, Optional Visible As Boolean = True, Optional Enable As Boolean = True) As Boolean
    ' Adds one text shared parameter, identified by strGuid, to a definition group in the
    ' temporary shared-parameter file, and binds it as an instance parameter to one category. It
    ' returns False without binding when IsSharedParameterExist finds the GUID already on an
    ' element of that category, or finds no elements in it. It also returns False when the
    ' definition file cannot be opened.
    Dim bParam As Boolean = IsSharedParameterExist(m_revitObj, strGuid, cCategory)
    If bParam.Equals(False) Then

      Dim strName As String = GetNameFromParameter(pPram)
      Dim pDef As Autodesk.Revit.DB.Definition = Nothing
      ' Passing False keeps an existing temporary file, so definitions written by earlier calls
      ' stay available and the lookups by name below can reuse them.
      Dim pDefinitionFile As DefinitionFile = AccessOrCreateExternalSharedParameterFile(m_revitObj, False)
      If pDefinitionFile Is Nothing Then Return False
      Dim pDefGroups As DefinitionGroups = pDefinitionFile.Groups
      Dim cGroup As DefinitionGroup = Nothing
      ' Group and definition are looked up by name before being created, so repeated calls reuse
      ' them. _F and _C members share a name but use different groups, so each group holds its own
      ' definition.
      cGroup = pDefGroups.Item(DefGroupName)
      If cGroup Is Nothing Then
        pDefGroups.Create(DefGroupName)
        cGroup = pDefGroups.Item(DefGroupName)
      End If

      pDef = cGroup.Definitions.Item(strName)
      If pDef Is Nothing Then
        ' The definition gets the GUID passed in, which every caller in this class takes from
        ' GetUIDFromParameter. That GUID is what lets GetParameter find the parameter again.
        ' Visible decides whether the parameter shows to the user.
        cGroup.Definitions.Create(strName, Autodesk.Revit.DB.ParameterType.Text, Visible, strGuid)
        pDef = cGroup.Definitions.Item(strName)
      End If

      Dim pCat As Autodesk.Revit.DB.CategorySet = m_revitObj.Application.Create.NewCategorySet()
      Dim mCat As Autodesk.Revit.DB.Category = Nothing
      mCat = m_revitObj.ActiveUIDocument.Document.Settings.Categories(cCategory)
      pCat.Insert(mCat)

      Dim pInstance As Autodesk.Revit.DB.InstanceBinding = m_revitObj.Application.Create.NewInstanceBinding(pCat)
      ' The binding changes the document, so this step needs the caller's open transaction.
      m_revitObj.ActiveUIDocument.Document.ParameterBindings.Insert(pDef, pInstance)

      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Deletes the temporary shared-parameter file at the same path
  ''' AccessOrCreateExternalSharedParameterFile builds. Returns True only when the file existed and
  ''' was deleted.
  ''' </summary>
  Shared Function fnDeleteSharedParameterFile() As Boolean
    Dim TempDirFile As String = System.IO.Path.GetTempPath()
    TempDirFile = TempDirFile + "\GSASharedParameters_8_7_33_RS12.txt"
    If System.IO.File.Exists(TempDirFile) Then
      Try
        System.IO.File.Delete(TempDirFile)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End If
    Return False
  End Function

  ''' <summary>
  ''' Points the application's shared-parameter file setting at a file in the temp folder, creates
  ''' that file empty if it is absent, and opens it. The setting belongs to the application, so any
  ''' shared-parameter file configured earlier is replaced until something sets it again.
  ''' </summary>
  Private Shared Function AccessOrCreateExternalSharedParameterFile(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, ByRef bDeleteIfExist As Boolean) As DefinitionFile
    Dim sharedParamFile As String = System.IO.Path.GetTempPath()
    sharedParamFile = sharedParamFile + "\GSASharedParameters_8_7_33_RS12.txt"
    ' Deleting first gives a fresh file. A failed delete is ignored, and the existing file is
    ' used.
    If bDeleteIfExist.Equals(True) AndAlso System.IO.File.Exists(sharedParamFile) Then
      Try
        System.IO.File.Delete(sharedParamFile)
      Catch ex As Exception
      End Try
    End If

    Dim pDefinitionFile As DefinitionFile = Nothing
    Dim fileInfo As New System.IO.FileInfo(sharedParamFile)
    Dim bExists As Boolean = fileInfo.Exists
    If Not bExists Then
      ' The stream is closed at once so the file is not held open when Revit reads it.
      Dim stream As System.IO.FileStream = System.IO.File.Create(sharedParamFile)
      stream.Close()
    End If

    ' The setting is assigned before OpenSharedParameterFile because that call opens whichever
    ' file the setting names.
    m_revitObj.Application.SharedParametersFilename = sharedParamFile
    pDefinitionFile = m_revitObj.Application.OpenSharedParameterFile()
    Return pDefinitionFile
  End Function


  ''' <summary>
  ''' Finds the parameter by its fixed GUID, then by its shared name, and writes value as text.
  ''' Nothing is written when the element has neither.
  ''' </summary>
  Shared Function SetParameter(family As Autodesk.Revit.DB.FamilyInstance, ByRef pEnum As GSAParameter, ByRef value As Int32) As Boolean
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      ' The name is the same for the _F and _C members, so this fallback finds whichever of the
      ' pair the element carries.
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    If oParameter IsNot Nothing Then
      oParameter.[Set](value.ToString())
    End If

  End Function

  ''' <summary>
  ''' Lookup order used by every reader in this class: GUID first, then name. The result is Nothing
  ''' when the element has neither.
  ''' </summary>
  Shared Function GetParameter(family As Autodesk.Revit.DB.FamilyInstance, ByRef pEnum As GSAParameter) As Parameter
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    Return oParameter
  End Function

  ''' <summary>
  ''' Level version of the GUID-then-name write, used for the grid-plane id.
  ''' </summary>
  Shared Function SetParameter(family As Autodesk.Revit.DB.Level, ByRef pEnum As GSAParameter, ByRef value As Int32) As Boolean
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    If oParameter IsNot Nothing Then
      oParameter.[Set](value.ToString())
    End If

  End Function

  ''' <summary>
  ''' Level version of the GUID-then-name lookup.
  ''' </summary>
  Shared Function GetParameter(family As Autodesk.Revit.DB.Level, ByRef pEnum As GSAParameter) As Parameter
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    Return oParameter
  End Function


  ''' <summary>
  ''' Grid version of the GUID-then-name write, used for the grid-line id.
  ''' </summary>
  Shared Function SetParameter(family As Autodesk.Revit.DB.Grid, ByRef pEnum As GSAParameter, ByRef value As Int32) As Boolean
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    If oParameter IsNot Nothing Then
      oParameter.[Set](value.ToString())
    End If

  End Function


  ''' <summary>
  ''' Grid version of the GUID-then-name lookup.
  ''' </summary>
  Shared Function GetParameter(family As Autodesk.Revit.DB.Grid, ByRef pEnum As GSAParameter) As Parameter
    Dim oParameter As Parameter = family.Parameter(GetUIDFromParameter(pEnum))
    If oParameter Is Nothing Then
      oParameter = family.Parameter(GetNameFromParameter(pEnum))
    End If
    Return oParameter
  End Function


  ''' <summary>
  ''' Writes Value as text into Explicit_F for beams and braces, or into Explicit_C for any other
  ''' instance. Nothing happens when the element lacks that parameter.
  ''' </summary>
  Shared Function SetExplicit(family As Autodesk.Revit.DB.FamilyInstance, ByRef Value As Int32) As Boolean
    Dim oParameter As Parameter = Nothing

    If IsFraming(family) Then
      oParameter = GetParameter(family, GSAParameter.Explicit_F)
    Else
      oParameter = GetParameter(family, GSAParameter.Explicit_C)
    End If

    If oParameter IsNot Nothing Then
      oParameter.Set(Value.ToString())
    End If
  End Function


  ''' <summary>
  ''' True when the element's Explicit parameter, framing or column, holds a non-empty value, which
  ''' is returned through Value. If the parameter exists but is empty, Value receives that empty
  ''' text. If the parameter is missing, Value keeps the caller's value.
  ''' </summary>
  Shared Function IsExplicit(family As Autodesk.Revit.DB.FamilyInstance, ByRef Value As String) As Boolean
    Dim oParameter As Parameter = Nothing

    If IsFraming(family) Then
      oParameter = GetParameter(family, GSAParameter.Explicit_F)
    Else
      oParameter = GetParameter(family, GSAParameter.Explicit_C)
    End If
    If oParameter IsNot Nothing Then
      Value = ParameterValueString(oParameter)
      If Not String.IsNullOrEmpty(Value) Then Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Maps each beam, brace and column that carries a reference id to that element, keyed by the id.
  ''' When the Explicit parameter also holds a parsable integer, the key is the negated id, so for
  ''' positive ids explicit elements sort before all others. Example: id 12 with Explicit '5' gives
  ''' key -12, and without it 12. Elements with an empty or missing reference are skipped. A
  ''' reference that does not parse is stored under key 0.
  ''' </summary>
  Shared Function GetFamilyInstanceMap(ByRef EleSet As ElementSet) As SortedList(Of Int32, FamilyInstance)
    Dim cMap As New SortedList(Of Int32, FamilyInstance)
    For Each ele As Element In EleSet
      If TypeOf ele Is Autodesk.Revit.DB.FamilyInstance Then
        Dim famInst As Autodesk.Revit.DB.FamilyInstance = DirectCast(ele, Autodesk.Revit.DB.FamilyInstance)

        If (StructuralType.Beam = famInst.StructuralType) Or (StructuralType.Brace = famInst.StructuralType) Or (StructuralType.Column = famInst.StructuralType) Then
          ' FindGSAID reads the element reference, or the member reference when the element
          ' reference is absent. An empty result skips the element below.
          Dim GsaIdString As String = FindGSAID(famInst)

          Dim pParameter As Parameter = Nothing

          If IsFraming(famInst) Then
            pParameter = GetParameter(famInst, GSAParameter.Explicit_F)
          Else
            pParameter = GetParameter(famInst, GSAParameter.Explicit_C)
          End If

          Dim pValueString As String = Nothing
          ' AsString gives Nothing for an unset value, which counts as not explicit below.
          If pParameter IsNot Nothing Then pValueString = pParameter.AsString

          Dim bResult As Boolean = True
          Dim bFound As Boolean = True
          Dim GSAId As Integer = 0
          Dim RevitId As Integer = 0

          If Not String.IsNullOrEmpty(GsaIdString) Then

            Try
              GSAId = Integer.Parse(GsaIdString)
            Catch ex As Exception
              bFound = False
            End Try
          Else
            Continue For
          End If
          If Not String.IsNullOrEmpty(pValueString) Then
            Try
              RevitId = Integer.Parse(pValueString)
            Catch ex As Exception
              bResult = False
            End Try
          Else
            bResult = False
          End If
          If (bResult.Equals(True)) AndAlso (bFound.Equals(True)) Then
            ' The indexer adds or overwrites, so a later element with the same key replaces an
            ' earlier one instead of throwing.
            cMap(-GSAId) = famInst

          Else

            cMap(GSAId) = famInst
          End If
        End If
      End If
    Next
    Return cMap
  End Function

  ''' <summary>
  ''' Maps grid id to grid for every grid whose grid-line parameter has a value that parses to a
  ''' non-negative integer. The first grid with a given id wins, and later ones are ignored.
  ''' </summary>
  Shared Function GetGridInstanceMap(ByRef EleSet As ElementSet) As SortedList(Of Int32, Autodesk.Revit.DB.Grid)
    Dim cMap As New SortedList(Of Int32, Autodesk.Revit.DB.Grid)
    For Each ele As Element In EleSet
      If TypeOf ele Is Autodesk.Revit.DB.Grid Then
        Dim mGrid As Autodesk.Revit.DB.Grid = DirectCast(ele, Autodesk.Revit.DB.Grid)
        Dim cGridLine As Autodesk.Revit.DB.Parameter = GetParameter(mGrid, GSAParameter.GSA_Grid_Line)
        If (cGridLine IsNot Nothing) AndAlso (cGridLine.AsString() IsNot Nothing) Then
          Dim iGsaId As Integer = -1
          ' TryParse writes 0 when the text does not parse, so such grids are keyed under 0, not
          ' skipped.
          Int32.TryParse(cGridLine.AsString(), iGsaId)
          If iGsaId > -1 Then
            If cMap.ContainsKey(iGsaId).Equals(False) Then
              cMap.Add(iGsaId, ele)
            End If
          End If


        End If
      End If
    Next
    Return cMap
  End Function

  ''' <summary>
  ''' Level version of GetGridInstanceMap using the grid-plane parameter, with the same first-wins
  ''' rule and the same key 0 for text that does not parse.
  ''' </summary>
  Shared Function GetLevelInstanceMap(ByRef EleSet As ElementSet) As SortedList(Of Int32, Autodesk.Revit.DB.Level)
    Dim cMap As New SortedList(Of Int32, Autodesk.Revit.DB.Level)

    For Each ele As Element In EleSet
      If TypeOf ele Is Autodesk.Revit.DB.Level Then
        Dim mLevel As Autodesk.Revit.DB.Level = DirectCast(ele, Autodesk.Revit.DB.Level)
        Dim cGridLine As Autodesk.Revit.DB.Parameter = GetParameter(mLevel, GSAParameter.GSA_Grid_Plane)
        If (cGridLine IsNot Nothing) Then
          Dim iGsaId As Integer = -1
          Dim pStr As String = Nothing
          pStr = cGridLine.AsString()
          If pStr IsNot Nothing Then
            Int32.TryParse(cGridLine.AsString(), iGsaId)
            If iGsaId > -1 Then
              If cMap.ContainsKey(iGsaId).Equals(False) Then
                cMap.Add(iGsaId, ele)
              End If
            End If
          End If
        End If
      End If
    Next
    Return cMap
  End Function

  ''' <summary>
  ''' Returns the level's grid-plane id, or -1 when the parameter is missing or unset. Text that
  ''' does not parse gives 0, because TryParse overwrites iGsaId.
  ''' </summary>
  Shared Function GetLevelID(ByRef e As Autodesk.Revit.DB.Level) As Integer
    Dim iGsaId As Integer = -1
    Dim cGridLine As Autodesk.Revit.DB.Parameter = GetParameter(e, GSAParameter.GSA_Grid_Plane)
    If (cGridLine IsNot Nothing) AndAlso (cGridLine.AsString() IsNot Nothing) Then
      Int32.TryParse(cGridLine.AsString(), iGsaId)
    End If
    Return iGsaId
  End Function


  ''' <summary>
  ''' Returns the grid-line id of a grid: -1 when there is no parameter, otherwise TryParse's
  ''' result, which is 0 for unset or unparsable text.
  ''' </summary>
  Shared Function GetGridID(ByRef e As Autodesk.Revit.DB.Grid) As Integer
    Dim iGsaId As Integer = -1
    Dim cGridLine As Autodesk.Revit.DB.Parameter = GetParameter(e, GSAParameter.GSA_Grid_Line)
    If cGridLine IsNot Nothing Then
      Int32.TryParse(cGridLine.AsString(), iGsaId)
    End If
    Return iGsaId
  End Function
  ''' <summary>
  ''' Linear search for the first beam, brace or column whose reference id equals GSAElemID. An
  ''' element without a reference keeps -1, so passing -1 matches the first such element. An element
  ''' whose reference text does not parse reads as 0.
  ''' </summary>
  Shared Function GetInstance(ByRef EleSet As ElementSet, ByRef GSAElemID As Int32) As Autodesk.Revit.DB.FamilyInstance
    For Each ele As Element In EleSet
      If TypeOf ele Is Autodesk.Revit.DB.FamilyInstance Then
        Dim famInst As Autodesk.Revit.DB.FamilyInstance = DirectCast(ele, Autodesk.Revit.DB.FamilyInstance)
        If (StructuralType.Beam = famInst.StructuralType) Or (StructuralType.Brace = famInst.StructuralType) Or (StructuralType.Column = famInst.StructuralType) Then
          Dim GSAId As Integer = -1
          FindGSAID(famInst, GSAId)
          If GSAId.Equals(GSAElemID) Then Return famInst
        End If

      End If
    Next

    Return Nothing
  End Function

  Shared Function SetGSAIDToMemberAndElement(ByRef e As FamilyInstance, ByRef GSAID As String, Optional bSetIfBlank As Boolean = False) As Boolean
    Dim oParameter As Parameter = Nothing

    ' The element reference is written, or else the member reference, the order in which
    ' FindGSAID reads them. A GSAID of Nothing returns False.
    If GSAID IsNot Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_C)
      End If
    End If
    If GSAID IsNot Nothing AndAlso oParameter Is Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_C)
      End If
    End If

    ' With bSetIfBlank, an existing value is kept unless it is empty, so a second call does not
    ' overwrite an id. Each '%' in the id is stored as a space, as in FormatMapKey.
    If oParameter IsNot Nothing Then
      If bSetIfBlank Then
        If String.IsNullOrEmpty(oParameter.AsString()) Then
          oParameter.Set(GSAID.Replace("%", " "))
        End If
      Else
        oParameter.Set(GSAID.Replace("%", " "))
      End If
    Else
      Return False
    End If

    Return True

  End Function

  ''' <summary>
  ''' Writes up to four section fields of symsec onto the element's framing or column parameters:
  ''' name, description, section number (only when above 0) and unique id. Each '%' becomes a space.
  ''' A field that is Nothing, or whose parameter the element lacks, is skipped. With bSetIfBlank, a
  ''' non-empty existing value is kept. When no exception is thrown, the result is True.
  ''' </summary>
  Shared Function SetSectionDetailTosharedParameter(ByRef e As FamilyInstance, ByRef symsec As SymbolSection, Optional bSetIfBlank As Boolean = False) As Boolean
    Dim oParameter As Parameter = Nothing
    If symsec.GsaSecName IsNot Nothing Then
      If oParameter Is Nothing Then
        If IsFraming(e).Equals(True) Then
          oParameter = GetParameter(e, GSAParameter.GSA_Section_Name_F)
        Else
          oParameter = GetParameter(e, GSAParameter.GSA_Section_Name_C)
        End If
      End If
      If oParameter IsNot Nothing Then
        If bSetIfBlank Then
          If String.IsNullOrEmpty(oParameter.AsString()) Then
            oParameter.Set(symsec.GsaSecName.Replace("%", " "))
          End If
        Else
          oParameter.Set(symsec.GsaSecName.Replace("%", " "))
        End If
      End If
    End If

    If symsec.GsaDesc IsNot Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Section_Description_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Section_Description_C)
      End If
      If oParameter IsNot Nothing Then
        If bSetIfBlank Then
          If String.IsNullOrEmpty(oParameter.AsString()) Then
            oParameter.Set(symsec.GsaDesc.Replace("%", " "))
          End If
        Else
          oParameter.Set(symsec.GsaDesc.Replace("%", " "))
        End If
      End If
    End If

    ' The section number is written as text, so readers such as FindGSASectionRefrence parse it
    ' back with TryParse.
    If symsec.GsaSecNum > 0 Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Section_Reference_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Section_Reference_C)
      End If
      If oParameter IsNot Nothing Then
        If bSetIfBlank Then
          If String.IsNullOrEmpty(oParameter.AsString()) Then
            oParameter.Set(symsec.GsaSecNum.ToString().Replace("%", " "))
          End If
        Else
          oParameter.Set(symsec.GsaSecNum.ToString().Replace("%", " "))
        End If
      End If
    End If

    If symsec.uid IsNot Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Section_UniqueID_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Section_UniqueID_C)
      End If
      If oParameter IsNot Nothing Then
        If bSetIfBlank Then
          If String.IsNullOrEmpty(oParameter.AsString()) Then
            oParameter.Set(symsec.uid.Replace("%", " "))
          End If
        Else
          oParameter.Set(symsec.uid.Replace("%", " "))
        End If
      End If
    End If
    Return True
  End Function


  ''' <summary>
  ''' Reports whether the element has the section unique-id parameter at all; its value is not read.
  ''' </summary>
  Shared Function FindGSASectionUID(ByRef e As Autodesk.Revit.DB.FamilyInstance) As Boolean
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Section_UniqueID_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Section_UniqueID_C)
    End If

    If oParameter IsNot Nothing Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Section name text from the framing or column parameter. The result is an empty string when the
  ''' parameter is missing, but AsString can still give Nothing when the parameter exists and is
  ''' unset.
  ''' </summary>
  Shared Function FindGSASectionName(ByRef e As Autodesk.Revit.DB.FamilyInstance) As String
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Name_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Name_C)
    End If
    If oParameter IsNot Nothing Then
      Return oParameter.AsString()
    Else
      Return ""
    End If
  End Function


  ''' <summary>
  ''' Section description text, with the same rules as FindGSASectionName: an empty string when the
  ''' parameter is missing, and possibly Nothing when it is unset.
  ''' </summary>
  Shared Function FindGSASectionDesc(ByRef e As Autodesk.Revit.DB.FamilyInstance) As String
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Description_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Description_C)
    End If
    If oParameter IsNot Nothing Then
      Return oParameter.AsString()
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Section reference as an integer: -1 when the parameter is missing, and 0 when its text is
  ''' unset or not a number, because TryParse overwrites iSecRef.
  ''' </summary>
  Shared Function FindGSASectionRefrence(ByRef e As Autodesk.Revit.DB.FamilyInstance) As Integer
    Dim iSecRef As Integer = -1
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Reference_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Section_Reference_C)
    End If
    If oParameter IsNot Nothing Then Int32.TryParse(oParameter.AsString(), iSecRef)

    Return iSecRef

  End Function


  ''' <summary>
  ''' Reads the element reference into GsaId, or the member reference when the element reference
  ''' parameter is absent. Returns True whenever either parameter exists, even if its text does not
  ''' parse. GsaId is untouched when the result is False.
  ''' </summary>
  Shared Function FindGSAID(ByRef e As Autodesk.Revit.DB.FamilyInstance, ByRef GsaId As Integer) As Boolean
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_C)
    End If

    If oParameter Is Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_C)
      End If

    End If

    If oParameter IsNot Nothing Then
      ' TryParse sets GsaId to 0 when the text is unset or not a number, yet the result is still
      ' True.
      Int32.TryParse(oParameter.AsString(), GsaId)
      Return True
    Else
      Return False
    End If


  End Function

  ''' <summary>
  ''' String version of FindGSAID: the raw text of the element or member reference, or Nothing when
  ''' neither parameter exists.
  ''' </summary>
  Shared Function FindGSAID(ByRef e As Autodesk.Revit.DB.FamilyInstance) As String
    Dim oParameter As Parameter = Nothing
    If IsFraming(e).Equals(True) Then
      oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_F)
    Else
      oParameter = GetParameter(e, GSAParameter.GSA_Element_Reference_C)
    End If

    If oParameter Is Nothing Then
      If IsFraming(e).Equals(True) Then
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_F)
      Else
        oParameter = GetParameter(e, GSAParameter.GSA_Member_Reference_C)
      End If

    End If

    If oParameter IsNot Nothing Then
      Return oParameter.AsString()

    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Shortens a catalogue description to its first three tokens. The text is split on '%' and
  ''' spaces with empty parts dropped. If the first token is exactly 'CAT', the first three are
  ''' joined again with single spaces; otherwise the input is returned unchanged. Example:
  ''' 'CAT%A%B%C' gives 'CAT A B'. Nothing gives an empty string.
  ''' </summary>
  Shared Function GetRealDesc(ByRef sDec As String) As String

    If sDec IsNot Nothing Then

      Dim pStr As String() = Nothing
      pStr = sDec.Split(New Char() {"%"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
      If Object.Equals(pStr.GetValue(0), "CAT") Then
        Dim sFam As String = pStr(0) + " " + pStr(1) + " " + pStr(2)
        Return sFam
      Else
        Return sDec
      End If
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Walks section numbers 1 to m_gsaObj.HighestSection. For each section used as framing or
  ''' column, it records a key made of the shortened description plus 'Framing' or 'Column'. A
  ''' section with no Revit family gets a value of the form 'Key@Framing@ @ '. A catalogue section
  ''' that does map gets 'Key@Framing@Family@Section'. Column values follow the same forms.
  ''' </summary>
  Shared Sub ListofUnmappedSection(ByRef m_gsaObj As Pellenex.Gsa.DotNetHelpers.GsaComUtil, ByRef ELOrMe As String, ByRef bMemberType As Boolean, ByRef strVer As String, ByRef strInc As String, ByRef dict As Dictionary(Of String, String))

    Dim CS As Integer = m_gsaObj.HighestSection
    Dim sSecName As String = ""
    Dim sSecComment As String = ""
    Dim SecMat As Integer = 0
    Dim sectionDesc As String
    sSecName = ""
    sSecComment = ""
    SecMat = 0
    sectionDesc = ""
    Dim bSectionFound As Boolean = False
    Dim bIsCatalog As Boolean = False
    Dim PrimaryKey As String = ""
    Dim SecondaryKey As String = ""
    Dim Key As String
    ' Section numbers are taken as 1 through HighestSection, so m_gsaObj.Section must report False
    ' for numbers with no section, and those are skipped.
    For i As Integer = 1 To CS
      bSectionFound = False
      sectionDesc = ""


      If (m_gsaObj.Section(i, sSecName, sSecComment, SecMat, sectionDesc)).Equals(True) Then
        If String.IsNullOrEmpty(sectionDesc) = False Then

          sectionDesc.Replace("%", " ")
          Key = GetRealDesc(sectionDesc)
          ' Only FRAMING and COLUMN usage produce keys; any other value returned by
          ' SectionUsageType is left out.
          Dim sUsage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage = m_gsaObj.SectionUsageType(ELOrMe, i, strVer, strInc, bMemberType)
          If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) OrElse sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.COLUMN) Then
            ' The ByRef flags bSectionFound and bIsCatalog decide which kind of entry is recorded.
            ' bSectionFound is reset at the top of each pass so an earlier hit does not carry
            ' over.
            Dim sFamilyname As String = m_gsaObj.SectionToRevitFamily(sectionDesc, sUsage, sSecName, bSectionFound, bIsCatalog)
            If bSectionFound.Equals(False) Then

              If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) Then
                PrimaryKey = Key + "Framing"
                SecondaryKey = Key + "@Framing@" + " @ "

              Else
                PrimaryKey = Key + "Column"
                SecondaryKey = Key + "@Column@" + " @ "
              End If
            Else


              If bIsCatalog.Equals(True) Then
                If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) Then
                  PrimaryKey = Key + "Framing"
                  SecondaryKey = Key & "@Framing@" + sFamilyname + "@" + sSecName + ""
                Else
                  PrimaryKey = Key + "Column"
                  SecondaryKey = Key & "@Column@" + sFamilyname + "@" + sSecName + ""
                End If

              End If
            End If
          End If

        End If

        ' An existing key is kept, so the first section with a given description and usage decides
        ' the stored value.
        If String.IsNullOrEmpty(PrimaryKey) = False Then
          If dict.ContainsKey(PrimaryKey).Equals(False) Then
            dict.Add(PrimaryKey, SecondaryKey)
          End If

        End If

      End If

    Next


  End Sub

#End Region

  ''' <summary>
  ''' True for beams, braces and columns, the three structural types that every map and search in
  ''' this class handles.
  ''' </summary>
  Shared Function IsStructural(ByVal Instance As Autodesk.Revit.DB.FamilyInstance) As Boolean

    If (StructuralType.Beam = Instance.StructuralType) Or (StructuralType.Brace = Instance.StructuralType) Or (StructuralType.Column = Instance.StructuralType) Then
      Return True

    End If
    Return False

  End Function

  ''' <summary>
  ''' Beams and braces count as framing. This test chooses the _F parameter everywhere in the class,
  ''' and every other instance, including non-structural ones, gets the _C parameter.
  ''' </summary>
  Shared Function IsFraming(ByVal Instance As Autodesk.Revit.DB.FamilyInstance) As Boolean
    If (StructuralType.Beam = Instance.StructuralType) Or (StructuralType.Brace = Instance.StructuralType) Then Return True
    Return False
  End Function

  Shared Function IsColumn(ByVal Instance As Autodesk.Revit.DB.FamilyInstance) As Boolean
    If StructuralType.Column = Instance.StructuralType Then Return True

    Return False
  End Function

#Region "Editmap"
  Shared Function IsSectionNumberExist(iSecNum As Integer, SecRef As List(Of Integer)) As Boolean
    If SecRef.Contains(iSecNum) Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Scans the whole map without stopping early. The result is True when any section already uses
  ''' the number. EditSectionMap uses this to find a free number.
  ''' </summary>
  Shared Function IsSectionNumberExist(isecNum As Integer, secMap As SortedList(Of Integer, SymbolSection)) As Boolean
    Dim bExist As Boolean = False
    For Each keyValue As KeyValuePair(Of Integer, SymbolSection) In secMap
      Dim symsection As SymbolSection = keyValue.Value
      If symsection.GsaSecNum = isecNum Then

        bExist = True

      End If
    Next
    Return bExist
  End Function

  ''' <summary>
  ''' True only when the uid maps to a number above 0. A missing uid leaves secNum at 0 after
  ''' TryGetValue, which also gives False.
  ''' </summary>
  Shared Function IsSectionNumberExist(StrUid As String, ByVal SymbolUidToSecNum As SortedList(Of String, Integer)) As Boolean
    Dim secNum As Integer = -1

    SymbolUidToSecNum.TryGetValue(StrUid, secNum)

    If secNum > 0 Then
      Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Returns all sections in the map that share a number, in key order. The section asked about is
  ''' included.
  ''' </summary>
  Shared Function FindSectionNumber(isecNum As Integer, secMap As SortedList(Of Integer, SymbolSection)) As List(Of SymbolSection)
    Dim listSym As New List(Of SymbolSection)
    For Each keyValue As KeyValuePair(Of Integer, SymbolSection) In secMap
      Dim symsection As SymbolSection = keyValue.Value
      If symsection.GsaSecNum = isecNum Then

        listSym.Add(symsection)

      End If
    Next
    Return listSym
  End Function

  ''' <summary>
  ''' Gives a new, unused number to each section whose GsaSecNum is shared with another entry. The
  ''' search for a free value starts at the smallest number in the map and moves upward, and each
  ''' new number is also stored in SymbolUidToSecNum under the section's uid. Example: numbers 1, 1
  ''' and 2. The first section is given 3, because 1 and 2 are taken, and the second section, now
  ''' unique, keeps 1.
  ''' </summary>
  Shared Function EditSectionMap(ByRef secMap As SortedList(Of Integer, SymbolSection), ByRef SymbolUidToSecNum As SortedList(Of String, Integer)) As Boolean

    Dim iVal As Integer = 1000000000
    For Each keyValue As KeyValuePair(Of Integer, SymbolSection) In secMap
      Dim symsection As SymbolSection = keyValue.Value
      If symsection.GsaSecNum < iVal Then
        iVal = symsection.GsaSecNum
      End If
    Next
    Dim listSymSection As New List(Of SymbolSection)
    For Each keyValue As KeyValuePair(Of Integer, SymbolSection) In secMap

      Dim symsection As SymbolSection = keyValue.Value
      listSymSection.Clear()
      listSymSection = FindSectionNumber(symsection.GsaSecNum, secMap)
      For i As Integer = 0 To listSymSection.Count - 1

        If symsection.Equals(listSymSection(i)) Then
          Continue For
        End If

        ' iVal only moves upward and is never reset, so numbers given out stay unique against
        ' everything assigned earlier in the pass.
        While IsSectionNumberExist(iVal, secMap)
          iVal = iVal + 1
        End While

        symsection.GsaSecNum = iVal
        SymbolUidToSecNum(symsection.uid) = symsection.GsaSecNum
      Next

    Next

  End Function

  ''' <summary>
  ''' True when both lists have the same count and every item of List1 occurs in List2. Repeats are
  ''' not matched one for one, so {1,1,2} and {1,2,2} compare as equal.
  ''' </summary>
  Public Shared Function CompareList(List1 As List(Of Integer), List2 As List(Of Integer)) As Boolean

    If (List1.Count <> List2.Count) Then Return False

    For i As Integer = 0 To List1.Count - 1
      If List2.Contains(List1(i)) = False Then Return False
    Next
    Return True


  End Function

#End Region

  ''' <summary>
  ''' For each section in m_newSections, in ascending key order, adds its shortened description to
  ''' NewSecMap. For framing or column use, it adds a line to unMap, 'Used as Framing in GSA:- ' or
  ''' 'Used as Column in GSA:- ' plus the key, when no family is found or the section is a catalogue
  ''' one. Catalogue sections with a family also get a trialMap line of the form 'Key - Family -
  ''' Section.rfa'. Entries are appended without a duplicate check.
  ''' </summary>
  Shared Sub ListofUnmappedSection(ByRef m_gsaObj As Pellenex.Gsa.DotNetHelpers.GsaComUtil, ByRef m_newSections As SortedList(Of Integer, SymbolSection), ByRef ELOrMe As String, ByRef bMemberType As Boolean, ByRef strVer As String, ByRef strInc As String, ByRef NewSecMap As List(Of String), ByRef unMap As List(Of String), ByRef trialMap As List(Of String))

    Dim CS As Integer = m_newSections.Count - 1
    Dim sSecName As String = ""
    Dim sSecComment As String = ""
    Dim SecMat As Integer = 0
    Dim sectionDesc As String = ""
    sSecName = ""
    sSecComment = ""
    SecMat = 0
    sectionDesc = ""
    Dim bSectionFound As Boolean = False
    Dim bIsCatalog As Boolean = False
    Dim PrimaryKey As String = ""
    Dim SecondaryKey As String = ""
    Dim Key As String
    For i As Integer = 0 To CS

      Dim sSecNum As Integer
      bSectionFound = False
      sectionDesc = ""
      sSecNum = m_newSections.Keys(i)

      If (m_gsaObj.Section(sSecNum, sSecName, sSecComment, SecMat, sectionDesc)).Equals(True) Then
        If String.IsNullOrEmpty(sectionDesc) = False Then
          Key = GetRealDesc(sectionDesc)
          NewSecMap.Add(Key)
          Dim sUsage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage = m_gsaObj.SectionUsageType(ELOrMe, sSecNum, strVer, strInc, bMemberType)
          If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) OrElse sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.COLUMN) Then
            Dim sFamilyname As String = m_gsaObj.SectionToRevitFamily(sectionDesc, sUsage, sSecName, bSectionFound, bIsCatalog)
            If bSectionFound.Equals(False) Then

              If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) Then
                unMap.Add("Used as Framing in GSA:- " + Key)

              Else
                unMap.Add("Used as Column in GSA:- " + Key)
              End If
            Else

              If bIsCatalog.Equals(True) Then
                If sUsage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) Then
                  unMap.Add("Used as Framing in GSA:- " + Key)
                  trialMap.Add("Used as Framing in GSA:- " + Key + " - " + sFamilyname + " - " + sSecName + ".rfa")
                Else
                  unMap.Add("Used as Column in GSA:- " + Key)
                  trialMap.Add("Used as Column in GSA:- " + Key + " - " + sFamilyname + " - " + sSecName + ".rfa")
                End If

              End If
            End If
          End If

        End If
      End If

    Next
  End Sub


  ''' <summary>
  ''' Checks column 0 of every row except the last one, which is the new-row placeholder when the
  ''' grid allows adding rows.
  ''' </summary>
  Private Shared Function SecDescFoundInGridView(ByRef Desc As String, ByRef grdView As DataGridView) As Boolean

    If grdView IsNot Nothing Then
      Dim i As Integer = 0
      For i = 0 To grdView.Rows.Count - 2
        If (grdView.Rows(i).Cells(0).Value).Equals(Desc) Then Return True

      Next
    End If

    Return False
  End Function

  ''' <summary>
  ''' Looks only at the first structural framing or column family instance in the document and
  ''' reports whether it has the section unique-id parameter. With no such instance, the result is
  ''' False.
  ''' </summary>
  Shared Function IsGSASharedParameterExist(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication) As Boolean


    Dim categoryFilter As New ElementCategoryFilter(BuiltInCategory.OST_StructuralFraming)
    Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_StructuralColumns)

    Dim logicOrFilter As New LogicalOrFilter(categoryFilter1, categoryFilter)

    Dim collector As FilteredElementCollector = New FilteredElementCollector(m_revitObj.ActiveUIDocument.Document)
    collector.WherePasses(logicOrFilter)
    Dim iterator As IEnumerator = collector.GetEnumerator
    iterator.Reset()

    While (iterator.MoveNext())
      If TypeOf iterator.Current Is Autodesk.Revit.DB.FamilyInstance Then
        Dim famInst As Autodesk.Revit.DB.FamilyInstance = DirectCast(iterator.Current, Autodesk.Revit.DB.FamilyInstance)
        Return FindGSASectionUID(famInst)


      End If
    End While
    Return False
  End Function

  ''' <summary>
  ''' True when any framing or column instance holds elem in its Explicit parameter: the framing
  ''' parameter for beams and braces, the column parameter otherwise. The value is compared as an
  ''' integer after TryParse.
  ''' </summary>
  Shared Function IsExplicitInSharedParameter(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, elem As Integer) As Boolean


    Dim categoryFilter As New ElementCategoryFilter(BuiltInCategory.OST_StructuralFraming)
    Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_StructuralColumns)

    Dim logicOrFilter As New LogicalOrFilter(categoryFilter1, categoryFilter)

    Dim collector As FilteredElementCollector = New FilteredElementCollector(m_revitObj.ActiveUIDocument.Document)
    collector.WherePasses(logicOrFilter)

    Dim cParameter As Parameter = Nothing

    Dim iterator As IEnumerator = collector.GetEnumerator
    iterator.Reset()
    Dim iValue As Integer

    While (iterator.MoveNext())
      If TypeOf iterator.Current Is Autodesk.Revit.DB.FamilyInstance Then

        Dim famInst As Autodesk.Revit.DB.FamilyInstance = DirectCast(iterator.Current, Autodesk.Revit.DB.FamilyInstance)
        If IsFraming(famInst) Then
          cParameter = famInst.Parameter(GetUIDFromParameter(GSAParameter.Explicit_F))

          If cParameter Is Nothing Then cParameter = famInst.Parameter(GetNameFromParameter(GSAParameter.Explicit_F))

        Else
          cParameter = famInst.Parameter(GetUIDFromParameter(GSAParameter.Explicit_C))

          If cParameter Is Nothing Then cParameter = famInst.Parameter(GetNameFromParameter(GSAParameter.Explicit_C))

        End If

        If cParameter IsNot Nothing Then
          If String.IsNullOrEmpty(cParameter.AsString) = False Then
            iValue = -1
            ' Text that does not parse makes TryParse write 0, so an elem of 0 also matches such
            ' text.
            Int32.TryParse(cParameter.AsString, iValue)
            If iValue.Equals(elem) Then Return True
          End If

        End If

      End If
    End While
    Return False
  End Function

  ''' <summary>
  ''' Reports whether the parameter with pParamGuid is already present on an element of the given
  ''' category (grids, levels, framing or columns). The first element carrying it returns True, and
  ''' elements that exist but carry none of it give False.
  ''' </summary>
  Shared Function IsSharedParameterExist(ByRef m_revitObj As Autodesk.Revit.UI.UIApplication, pParamGuid As Guid, bBuilIn As BuiltInCategory) As Boolean

    Dim categoryFilter As LogicalOrFilter = Nothing
    Dim collector As FilteredElementCollector = New FilteredElementCollector(m_revitObj.ActiveUIDocument.Document)
    If bBuilIn.Equals(BuiltInCategory.OST_Grids) Then
      Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_Grids)
      collector.WherePasses(categoryFilter1)
    ElseIf bBuilIn.Equals(BuiltInCategory.OST_Levels) Then
      Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_Levels)
      collector.WherePasses(categoryFilter1)

    ElseIf bBuilIn.Equals(BuiltInCategory.OST_StructuralFraming) Then
      Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_StructuralFraming)
      collector.WherePasses(categoryFilter1)
    ElseIf bBuilIn.Equals(BuiltInCategory.OST_StructuralColumns) Then
      Dim categoryFilter1 As New ElementCategoryFilter(BuiltInCategory.OST_StructuralColumns)
      collector.WherePasses(categoryFilter1)
    End If

    Dim iterator As IEnumerator = collector.GetEnumerator
    iterator.Reset()
    Dim iCount As Integer = 0
    While (iterator.MoveNext())
      iCount = iCount + 1
      If bBuilIn.Equals(BuiltInCategory.OST_Grids) Then
        If TypeOf iterator.Current Is Autodesk.Revit.DB.Grid Then
          Dim mGrid As Autodesk.Revit.DB.Grid = DirectCast(iterator.Current, Autodesk.Revit.DB.Grid)
          Dim tParam As Parameter = mGrid.Parameter(pParamGuid)
          If tParam IsNot Nothing Then
            Return True
          End If
        End If
      ElseIf bBuilIn.Equals(BuiltInCategory.OST_Levels) Then
        If TypeOf iterator.Current Is Autodesk.Revit.DB.Level Then
          Dim mLevel As Autodesk.Revit.DB.Level = DirectCast(iterator.Current, Autodesk.Revit.DB.Level)
          Dim tParam As Parameter = mLevel.Parameter(pParamGuid)
          If tParam IsNot Nothing Then
            Return True
          End If
        End If
      Else
        If TypeOf iterator.Current Is Autodesk.Revit.DB.FamilyInstance Then
          Dim famInst As Autodesk.Revit.DB.FamilyInstance = DirectCast(iterator.Current, Autodesk.Revit.DB.FamilyInstance)
          Dim tParam As Parameter = famInst.Parameter(pParamGuid)
          If tParam IsNot Nothing Then
            Return True
          End If

        End If
      End If

    End While
    ' iCount counts every element visited, so it is below 1 only when the category has no
    ' elements. That case returns True, which makes CreateSharedParameter skip the binding.
    If iCount < 1 Then Return True
    Return False
  End Function


  ''' <summary>
  ''' Prefix for map keys chosen by a flag: 'FRAMING -' when True, the default, and 'COLUMN -'
  ''' otherwise.
  ''' </summary>
  Shared Function KeyForMap(Optional framing As Boolean = True) As String
    If framing Then
      Return "FRAMING -"
    End If
    Return "COLUMN -"
  End Function
  ''' <summary>
  ''' Only FRAMING usage gives 'FRAMING -'; any other usage value, not just COLUMN, gives 'COLUMN
  ''' -'.
  ''' </summary>
  Shared Function KeyForMap(ByVal usage As Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage) As String
    If usage.Equals(Pellenex.Gsa.DotNetHelpers.GsaComUtil.SectionUsage.FRAMING) Then
      Return "FRAMING -"
    End If
    Return "COLUMN -"
  End Function
  ''' <summary>
  ''' Only columns give 'COLUMN -'; beams, braces and every other structural type give 'FRAMING -'.
  ''' </summary>
  Shared Function KeyForMap(ByVal instance As Autodesk.Revit.DB.FamilyInstance) As String

    If instance.StructuralType.Equals(StructuralType.Column) Then
      Return "COLUMN -"
    End If
    Return "FRAMING -"

  End Function
  'Purpose -> Export
#Region "export Import"

  Shared Function ExportCSV(grdFraming As System.Windows.Forms.DataGridView) As Boolean

    ' Asks for a file name, then writes a fixed header row (GSA_Section_Description,
    ' Revit_Family_Type, Revit_Family) followed by the grid rows, with each cell as text in the
    ' grid's own column order. The result is True even when the dialog is cancelled or the write
    ' fails. A failure is shown in a message box.
    Dim saveFileDialog1 As New SaveFileDialog()

    saveFileDialog1.Title = "Save file"
    saveFileDialog1.InitialDirectory = "C:\"
    saveFileDialog1.Filter = "CSV Files (*.csv)|*.csv"
    saveFileDialog1.FilterIndex = 2
    saveFileDialog1.RestoreDirectory = True
    saveFileDialog1.FileName = "Export"


    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

    Try
      If saveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

        ''1 write to File

        Using writer As New DotNetHelpers.CsvFileWriter(saveFileDialog1.FileName.ToString())

          Dim header As New DotNetHelpers.CsvRow
          header.Add("GSA_Section_Description")
          header.Add("Revit_Family_Type")
          header.Add("Revit_Family")


          writer.WriteRow(header)

          ' Rows.Count - 2 leaves out the last row, the new-row placeholder when the grid allows
          ' adding rows. A cell with no value throws on ToString, which ends the export with the
          ' message box.
          For i As Integer = 0 To grdFraming.Rows.Count - 2

            Dim myRow As New DotNetHelpers.CsvRow

            For j As Integer = 0 To grdFraming.ColumnCount - 1

              myRow.Add(grdFraming.Rows(i).Cells(j).Value.ToString)
            Next
            writer.WriteRow(myRow)
          Next
        End Using

      End If


    Catch e As Exception
      MessageBox.Show(e.ToString())
    End Try

    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    Return True
  End Function

  Shared Function ImportCSV(ByRef dtable As DataTable, ByRef grdFraming As System.Windows.Forms.DataGridView) As Boolean
    ' Merges the grid's current rows, then a CSV file, into dtable, keyed by the section
    ' description in column 0, and binds the grid to the result. Cancelling the file dialog
    ' returns True with nothing changed. A file without the expected header, or any exception,
    ' shows a message and returns False.
    Dim iGSADesc As Integer = -1
    Dim iFamTyp As Integer = -1
    Dim iFam As Integer = -1
    Dim bDescFound As Boolean = False
    Dim bFamTypFound As Boolean = False
    Dim bFamFound As Boolean = False
    Dim cFilePath As New System.Windows.Forms.OpenFileDialog()

    cFilePath.Title = "Open File Dialog"
    cFilePath.InitialDirectory = "C:\"
    cFilePath.Filter = "CSV Files (*.csv)|*.csv"
    cFilePath.FilterIndex = 2
    cFilePath.RestoreDirectory = True

    Dim iRowNum As Integer = 0

    Dim strGSADesc As String = ""
    Dim strFamTyp As String = ""
    Dim strFam As String = ""
    Dim iCol As Integer = 0
    Dim bDesc As Boolean = False
    Dim bFamTYp As Boolean = False
    Dim bFam As Boolean = False
    Dim bRowCompleted As Boolean = False

    Dim aListSecDesc As New List(Of String)
    Dim aListDuplicateSec As New List(Of String)

    Dim dResult As System.Windows.Forms.DialogResult = DialogResult.Yes

    If dResult.Equals(System.Windows.Forms.DialogResult.Yes) Then
      If cFilePath.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

      Else
        Return True
      End If

      ' store the existing grids values

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
      Try

        Dim iStartRowIndex As Integer = 0
        Dim iEndRowIndex As Integer = 0
        ' Without a current cell, iEndRowIndex stays 0, so only the first grid row is copied. With
        ' one, every row up to the one before the placeholder is copied.
        If grdFraming.CurrentCell IsNot Nothing Then
          iStartRowIndex = grdFraming.CurrentCell.RowIndex
          If iStartRowIndex.Equals(grdFraming.Rows.Count - 2) Then iStartRowIndex = iStartRowIndex + 1
          iEndRowIndex = grdFraming.Rows.Count - 2
        End If
        Dim iStartIndex As Integer = iStartRowIndex
        Dim iIndex As Integer = iStartRowIndex

        Dim iValue As Integer = dtable.Rows.Count

        For i1 As Integer = 0 To iEndRowIndex
          If grdFraming.Rows(i1) IsNot Nothing Then
            Dim pData As DataRow = dtable.NewRow()
            If grdFraming.Rows(i1).Cells(0).Value IsNot Nothing Then
              pData(0) = grdFraming.Rows(i1).Cells(0).Value.ToString()
              aListSecDesc.Add(grdFraming.Rows(i1).Cells(0).Value.ToString())
              'GSA_Section_Description
              If grdFraming.Rows(i1).Cells(1).Value IsNot Nothing Then
                pData(1) = grdFraming.Rows(i1).Cells(1).Value.ToString()
                If grdFraming.Rows(i1).Cells(2).Value IsNot Nothing Then
                  pData(2) = grdFraming.Rows(i1).Cells(2).Value.ToString()
                  ' A grid row is copied only when all three of its cells have values and no table
                  ' row has the same description text, so rows already in dtable win over the
                  ' grid.
                  Dim b As Boolean = dtable.Select().ToList().Exists(Function(row) row(0).ToString() = pData(0).ToString())
                  If b.Equals(False) Then
                    dtable.Rows.Add(pData)
                  End If

                End If
              End If
            End If
          End If

        Next
        Dim filePath As String = cFilePath.FileName
        Dim bFirstLineReading As Boolean = True

        Using parser As New DotNetHelpers.CsvFileReader(filePath)
          Dim row As New DotNetHelpers.CsvRow
          While parser.ReadRow(row)
            bDesc = False
            bFamTYp = False
            bFam = False
            strGSADesc = ""
            strFamTyp = ""
            strFam = ""
            iCol = 0
            iRowNum = 0
            bRowCompleted = False
            ' This runs at the start of every line after the first. If the first line held none of
            ' the three header names, the file is rejected. Finding only some of them passes this
            ' check, but then no data row is ever added.
            If bFirstLineReading.Equals(False) AndAlso bDescFound = False AndAlso bFamTypFound = False AndAlso bFamFound = False Then
              MessageBox.Show(" File is not is correct format. Make sure first row should have value GSA_Section_Description, Revit_Family_Type,Revit_Family ")
              Return False
            End If
            For Each ss As String In row

              ' The header names may appear in any column order. Their positions are kept in
              ' iGSADesc, iFamTyp and iFam and matched against the index of each cell that
              ' follows.
              If ss.Equals("GSA_Section_Description") Then
                iGSADesc = iCol
                bDescFound = True
              End If

              If ss.Equals("Revit_Family_Type") Then
                iFamTyp = iCol
                bFamTypFound = True
              End If

              If ss.Equals("Revit_Family") Then
                iFam = iCol
                bFamFound = True
              End If

              If bDescFound.Equals(True) AndAlso bFamTypFound.Equals(True) AndAlso bFamFound.Equals(True) Then

                If bFirstLineReading.Equals(False) Then

                  ' iRowNum counts cells within the current line and is reset for each line, so
                  ' here it equals the column index.
                  If iGSADesc.Equals(iRowNum) Then
                    bDesc = True
                    strGSADesc = ss.ToString()
                    ' A description already in the grid, or seen earlier in the file, is recorded
                    ' in aListDuplicateSec, and the row is still merged below.
                    If aListSecDesc.Contains(strGSADesc) Then
                      If aListDuplicateSec.Contains(strGSADesc).Equals(False) Then
                        aListDuplicateSec.Add(strGSADesc)
                      End If
                    End If
                    If aListSecDesc.Contains(strGSADesc).Equals(False) Then
                      aListSecDesc.Add(strGSADesc)
                    End If
                  End If

                  If iFamTyp.Equals(iRowNum) Then
                    bFamTYp = True
                    strFamTyp = ss.ToString()
                  End If

                  If iFam.Equals(iRowNum) Then
                    bFam = True
                    strFam = ss.ToString()
                  End If

                  iRowNum = iRowNum + 1

                  ' The write needs the current cell to be non-empty. A line whose last mapped
                  ' cell is empty is therefore added only when a later non-empty cell follows, and
                  ' each later non-empty cell repeats the write with the same values.
                  If bDesc.Equals(True) AndAlso bFamTYp.Equals(True) AndAlso bFam.Equals(True) Then
                    Dim pData As DataRow

                    If String.IsNullOrEmpty(ss) = False Then

                      pData = dtable.NewRow()
                      pData(0) = strGSADesc
                      pData(1) = strFamTyp
                      pData(2) = strFam
                      Dim b As Boolean = dtable.Select.ToList().Exists(Function(row1) row1(0).ToString() = pData(0).ToString())
                      If b.Equals(False) Then
                        dtable.Rows.Add(pData)
                      Else

                        ' An existing description is updated in place. Rows.Find searches dtable's
                        ' primary key, so the table needs a key on the description column, and the
                        ' file's family and type replace the table's.
                        Dim tempRow As DataRow = dtable.Rows.Find(pData(0))
                        If tempRow IsNot Nothing Then
                          tempRow(1) = pData(1)
                          tempRow(2) = pData(2)
                        Else
                          Try
                            dtable.Rows.Add(pData)
                          Catch ex As Exception
                          End Try
                        End If
                      End If

                    End If

                  End If

                End If
              End If

              iCol = iCol + 1

            Next
            bFirstLineReading = False
          End While

        End Using

        ' Binding to dtable shows the merged rows. The grid's earlier rows survive only through
        ' the copy made before the file was read.
        grdFraming.DataSource = dtable
        grdFraming.Refresh()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

      Catch ex As Exception
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        MessageBox.Show("Something went wrong while import.")
        Return False
      End Try

    Else
      Return True
    End If
    Return True

  End Function

  Shared Function PasteClipboard(ByRef grdFraming As System.Windows.Forms.DataGridView, ByRef dtable As DataTable) As Boolean
    ' Merges tab- or comma-separated clipboard lines into dtable by section description and binds
    ' the grid to the result. Descriptions that were already present, or that were pasted twice,
    ' are listed in a message box at the end. Any exception shows a message and returns False.
    Try
      ' Clipboard text is split on carriage returns and line feeds, so CR LF line ends leave empty
      ' lines, which the loop below skips.
      Dim data As String = System.Windows.Forms.Clipboard.GetText()
      ' split the data by new line
      Dim rows As String() = data.Split(New Char() {ControlChars.Cr, ControlChars.Lf})
      Dim row As DataRow

      ' Descriptions already in the table seed the duplicate check, so pasting a description the
      ' table holds, or one that appears twice in the same paste, is listed at the end.
      Dim aListSecDesc As New List(Of String)
      Dim aListDuplicateSec As New List(Of String)
      For Each row In dtable.Rows
        If row.IsNull(0) = False Then aListSecDesc.Add(row(0).ToString())

      Next

      Dim iStartRowIndex As Integer = 0
      If grdFraming.CurrentCell IsNot Nothing Then iStartRowIndex = grdFraming.CurrentCell.RowIndex
      Dim iStartIndex As Integer = iStartRowIndex
      Dim iIndex As Integer = iStartRowIndex

      Dim iValue As Integer = dtable.Rows.Count
      ' loop through each line and insert into the datatable
      For Each line As String In rows


        If line.Length > 0 Then
          Dim pData As DataRow

          ' Tabs and commas both separate fields, and empty fields are dropped, so 'A,,B,C' reads
          ' as three fields A, B and C. Lines with fewer than three fields are ignored, and fields
          ' past the third are not used.
          Dim col() As String = line.Split(New String() {Chr(9), ","}, StringSplitOptions.RemoveEmptyEntries)
          pData = dtable.NewRow()
          If col.GetLength(0) >= 3 Then
            Dim bIsImportedEnough = False
            For i As Integer = 0 To 2
              If bIsImportedEnough Then

              Else
                Dim value As String = "Nothing"
                If String.IsNullOrEmpty(col(i)) Then
                  value = "Nothing"
                Else
                  value = col(i)
                End If

                If i.Equals(0) Then
                  If aListSecDesc.Contains(value) Then
                    If aListDuplicateSec.Contains(value).Equals(False) Then
                      aListDuplicateSec.Add(value)
                    End If
                  End If
                  If aListSecDesc.Contains(value).Equals(False) Then
                    aListSecDesc.Add(value)
                  End If
                End If

                pData(i) = value
              End If


            Next
            ' While iStartIndex, which starts at the current cell's row, is below the table's
            ' original row count, the pasted row is matched by description and all three values
            ' are overwritten. After that, new descriptions are appended, and known ones have only
            ' their type and family updated.
            If iStartIndex < iValue Then

              ' Rows.Find searches dtable's primary key with the description, so the table needs a
              ' primary key on that column. A missing row is added instead.
              Dim tempRow As DataRow = dtable.Rows.Find(pData(0))

              If tempRow IsNot Nothing Then
                tempRow(0) = pData(0)
                tempRow(1) = pData(1)
                tempRow(2) = pData(2)
                iStartIndex = iStartIndex + 1
              Else
                Try
                  dtable.Rows.Add(pData)
                  iStartIndex = iStartIndex + 1
                Catch ex As Exception

                End Try
              End If
            Else


              Dim b As Boolean = dtable.Select.ToList().Exists(Function(row1) row1(0).ToString() = pData(0).ToString())
              If b.Equals(False) Then
                dtable.Rows.Add(pData)
                iStartIndex = iStartIndex + 1
              Else
                Dim tData As DataRow = dtable.Rows.Find(pData(0))
                If tData IsNot Nothing Then
                  tData(1) = pData(1)
                  tData(2) = pData(2)

                Else
                  Try
                    dtable.Rows.Add(pData)
                  Catch ex As Exception
                  End Try
                End If

              End If
              iIndex = iIndex + 1
            End If
          End If
        End If
      Next

      grdFraming.DataSource = dtable
      grdFraming.Refresh()

      If aListDuplicateSec.Count > 0 Then

        Dim strDup As String = ""
        ' Each duplicate description is listed once, on its own line, in the order first seen.
        For i As Integer = 0 To aListDuplicateSec.Count - 1
          strDup = strDup + aListDuplicateSec(i) + Environment.NewLine

        Next

        MessageBox.Show("Following section description has duplicate entry and couldn't be imported" + Environment.NewLine + strDup)

      End If
    Catch ex As Exception
      MessageBox.Show("Something went wrong while import.")
      Return False
    End Try
    Return True
  End Function
  ''' <summary>
  ''' Copies the grid's selected cells in the grid's clipboard formats. Their text form separates
  ''' cells with tabs, which PasteClipboard reads back.
  ''' </summary>
  Shared Sub CopyClipboard(ByRef dgData As DataGridView)
    Dim data As DataObject = dgData.GetClipboardContent()
    Clipboard.SetDataObject(data)
  End Sub
  Shared Sub DeleteRecord(ByRef dgData As DataGridView, ByRef dtable As DataTable)
    Try

      Dim rowIndex As Integer
      ' This needs a current cell; without one, the exception is swallowed and nothing is deleted.
      rowIndex = dgData.CurrentCell.RowIndex
      ' A row bound to the table goes with its own table row, which takes it off the grid too:
      ' the table's index need not be the grid's once rows were added or sorted.
      Dim pRowView As DataRowView = TryCast(dgData.Rows(rowIndex).DataBoundItem, DataRowView)
      If pRowView IsNot Nothing Then
        pRowView.Row.Delete()
        Return
      End If
      ' For a row not bound to the table, the grid row is removed, and the table row at the same
      ' index is marked deleted.
      dgData.Rows.RemoveAt(rowIndex)
      dtable.Rows(rowIndex).Delete()
    Catch ex As Exception
    End Try


  End Sub
#End Region

End Class
