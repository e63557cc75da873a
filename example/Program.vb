Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Pellenex.Gsa.DotNetHelpers
Imports Pellenex.Gsa.GsRevit
Imports Pellenex.Gsa.GsRevit.mappingsDataSetTableAdapters

''' <summary>
''' Does a caller's part once: opens a GSA model, builds its members in a Revit document on the
''' stand-in through RevitUtil, and prints what was built and which sections have no mapping.
''' </summary>
Module Program

  ' The sample model's mappings: description, Revit type, Revit family.
  Private ReadOnly m_framing As String()() = {New String() {"STD%R%0.4%0.2", "UB203x133x30", "UB"}}
  ''' <summary>
  ''' Each inner array holds, in order, the description key, the Revit type name and the family
  ''' name, which is the order the Insert calls below pass them in.
  ''' </summary>
  Private ReadOnly m_columns As String()() = {New String() {"STD%C%0.6", "UC203x203x46", "UC"}}

  Function Main(ByVal args As String()) As Integer
    Dim gsaObj As New GsaComUtil()
    ' OrElse stops before args(0) is read when no argument is given, and the program then exits
    ' with code 1 without opening anything.
    If args.Length < 1 OrElse Not gsaObj.Open(args(0)) Then
      Console.Error.WriteLine("Cannot read the GSA model file: " & If(args.Length < 1, "none given", args(0)))
      Return 1
    End If
    ' The element and node records are read from GSA's own automation object.
    Dim gsaCom As Object = CreateObject("Gsa.ComAuto")
    ' This second automation object opens the same file separately from the one inside gsaObj, so
    ' that the NODE and EL records can be read directly here.
    gsaCom.Open(args(0))

    Dim framing As New GsRvt_FramingTableAdapter()
    For Each map As String() In m_framing
      ' GetData is fetched again for each mapping, so a row inserted for an earlier mapping is
      ' seen, and a description already in the table is left as it stands.
      If framing.GetData().Rows.Find(map(0)) Is Nothing Then framing.Insert(map(0), map(1), map(2))
    Next
    Dim columns As New GsRvt_ColumnsTableAdapter()
    For Each map As String() In m_columns
      If columns.GetData().Rows.Find(map(0)) Is Nothing Then columns.Insert(map(0), map(1), map(2))
    Next

    Dim app As New Autodesk.Revit.ApplicationServices.Application()
    ' The "Library" path is resolved from the program's own folder, not from the working
    ' directory.
    app.SetLibraryPaths(New Dictionary(Of String, String) From {{"Library", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "library")}})
    Dim doc As Document = app.NewProjectDocument("")
    Dim revitObj As New Autodesk.Revit.UI.UIApplication(app) With {.ActiveUIDocument = New Autodesk.Revit.UI.UIDocument(doc)}

    ' A level at each distinct node height.
    Dim nodes As New Dictionary(Of Integer, XYZ)
    ' Levels are keyed by elevation through RevitUtil's comparer, so nodes whose heights that
    ' comparer treats as one share a single level.
    Dim mapLevels As New SortedList(Of Double, String)(RevitUtil.ElevationComparer())
    For iNode As Integer = 1 To CInt(gsaCom.GwaCommand("HIGHEST,NODE"))
      Dim sNode As String() = CStr(gsaCom.GwaCommand("GET,NODE," & iNode)).Split(","c)
      ' A missing node number gives an empty line, which splits into one field, so gaps in the
      ' numbering leave no entry in nodes.
      If sNode.Length < 5 Then Continue For
      ' GSA coordinates are in metres and are scaled to feet here. For example, z = 3 becomes 3 *
      ' 3.280839 = 9.8425.
      nodes(iNode) = New XYZ(Val(sNode(2)), Val(sNode(3)), Val(sNode(4))) * gsaObj.m_cfLength
      ' Only the first node at a given height creates a level. The map stores that level's
      ' UniqueId.
      If Not mapLevels.ContainsKey(nodes(iNode).Z) Then mapLevels.Add(nodes(iNode).Z, doc.Create.NewLevel(nodes(iNode).Z).UniqueId)
    Next

    ' A member for each element whose section is mapped.
    Dim members As New Dictionary(Of FamilyInstance, String)
    For iEl As Integer = 1 To CInt(gsaCom.GwaCommand("HIGHEST,EL"))
      Dim sEl As String() = CStr(gsaCom.GwaCommand("GET,EL," & iEl)).Split(","c)
      If sEl.Length < 6 Then Continue For
      Dim iSec As Integer = CInt(sEl(3))
      Dim sName As String = "", sComment As String = "", iMat As Integer, sDesc As String = ""
      ' The Boolean result is ignored, so for a section that cannot be read sDesc stays empty.
      gsaObj.Section(iSec, sName, sComment, iMat, sDesc)
      ' Usage is judged by geometry: vertical elements are treated as columns and inclined ones as
      ' framing. It is taken from the first element that uses the section, so every element of
      ' that section gets the same kind.
      Dim usage As GsaComUtil.SectionUsage = gsaObj.SectionUsageType("EL", iSec, "COLUMN", "FRAMING", False)
      Dim sFamily As String = "", bFound As Boolean
      Dim sType As String = RevitUtil.NameToRevit(RevitUtil.GetRealDesc(sDesc), usage, gsaObj, sFamily, bFound)
      If Not bFound Then
        Console.WriteLine("Element " & iEl & ": section " & iSec & " (" & sDesc & ") has no mapping, skipped")
        Continue For
      End If
      Dim uid As String = ""
      ' The family file is named after the family plus ".rfa". On success, uid receives the
      ' symbol's UniqueId, which is looked up in the document on the next line.
      If Not RevitUtil.LoadFamilySymbol(revitObj, sType, sFamily & ".rfa", sFamily, uid, usage, False) Then
        Console.WriteLine("Element " & iEl & ": family type " & sFamily & ">" & sType & " not loaded, skipped")
        Continue For
      End If
      Dim symbol As FamilySymbol = DirectCast(doc.Element(uid), FamilySymbol)
      ' If an element's end node was skipped when the nodes were read, this lookup raises
      ' KeyNotFoundException.
      Dim pStart As XYZ = nodes(CInt(sEl(4))), pEnd As XYZ = nodes(CInt(sEl(5)))
      Dim instance As FamilyInstance
      If usage = GsaComUtil.SectionUsage.COLUMN Then
        instance = RevitUtil.CreateFamilyInstance_Column(revitObj, symbol, mapLevels, pStart, pEnd, 0, True, Nothing, Nothing)
      Else
        instance = RevitUtil.CreateFamilyInstance_Framing(revitObj, symbol, StructuralType.Beam, mapLevels, pStart, pEnd, 0, True, Nothing, Nothing)
      End If
      ' Each new instance is keyed to its GSA element number as text, and these ids are written
      ' after the shared parameter exists.
      members(instance) = iEl.ToString()
    Next

    ' This is called once, before any GSA id is written in the loop below.
    RevitUtil.CreateSharedParameter(revitObj, True)
    For Each pair As KeyValuePair(Of FamilyInstance, String) In members
      RevitUtil.SetGSAIDToMemberAndElement(pair.Key, pair.Value)
    Next

    Dim eleSet As New ElementSet()
    ' The set holds every FamilyInstance in the document, not only those in members.
    For Each e As Element In New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance))
      eleSet.Insert(e)
    Next
    Console.WriteLine("Members (GSA id, kind, Family>Type, ends in metres):")
    For Each pair As KeyValuePair(Of Integer, FamilyInstance) In RevitUtil.GetFamilyInstanceMap(eleSet)
      Dim offset1 As New XYZ(0, 0, 0), offset2 As New XYZ(0, 0, 0)
      Dim lines As IList(Of IList(Of XYZ)) = Nothing, arcs As IList(Of IList(Of XYZ)) = Nothing, others As IList(Of IList(Of XYZ)) = Nothing
      RevitUtil.GetPhysicalCoor(pair.Value, True, offset1, offset2, lines, arcs, others, False)
      Console.WriteLine("  " & pair.Key & "  " & RevitUtil.KeyForMap(pair.Value) & "  " & pair.Value.Symbol.Family.Name & ">" & pair.Value.Symbol.Name &
                        "  (" & RevitUtil.PointString(lines(0)(0)) & ") - (" & RevitUtil.PointString(lines(0)(1)) & ")")
    Next

    Dim unmapped As New Dictionary(Of String, String)
    ' Unmapped sections are gathered from elements with the same geometry-based usage rule that
    ' was used for creation above.
    RevitUtil.ListofUnmappedSection(gsaObj, "EL", False, "COLUMN", "FRAMING", unmapped)
    Console.WriteLine("Unmapped sections (description@usage@family@type):")
    For Each sValue As String In unmapped.Values
      Console.WriteLine("  " & sValue)
    Next
    Return 0
  End Function

End Module
