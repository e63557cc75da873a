''' <summary>
''' The mapping tables: for each GSA section description, the Revit family and type.
''' </summary>
<Global.System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class mappingsDataSet
  Inherits Global.System.Data.DataSet

  Private tableGsRvt_Columns As GsRvt_ColumnsDataTable
  Private tableGsRvt_Framing As GsRvt_FramingDataTable

  Public Sub New()
    MyBase.New
    Me.DataSetName = "mappingsDataSet"
    Me.tableGsRvt_Columns = New GsRvt_ColumnsDataTable()
    Me.tableGsRvt_Framing = New GsRvt_FramingDataTable()
    Me.Tables.Add(Me.tableGsRvt_Columns)
    Me.Tables.Add(Me.tableGsRvt_Framing)
  End Sub

  Public ReadOnly Property GsRvt_Columns() As GsRvt_ColumnsDataTable
    Get
      Return Me.tableGsRvt_Columns
    End Get
  End Property

  Public ReadOnly Property GsRvt_Framing() As GsRvt_FramingDataTable
    Get
      Return Me.tableGsRvt_Framing
    End Get
  End Property

  ''' <summary>
  ''' A mapping table: GSA_Section_Description, the primary key, then Revit_Family_Type and Revit_Family.
  ''' </summary>
  Public MustInherit Class MappingDataTable
    Inherits Global.System.Data.DataTable

    Protected Sub New(ByVal tableName As String)
      MyBase.New(tableName)
      Dim columnDescription As Global.System.Data.DataColumn = Me.Columns.Add("GSA_Section_Description", GetType(String))
      Me.Columns.Add("Revit_Family_Type", GetType(String))
      Me.Columns.Add("Revit_Family", GetType(String))
      columnDescription.AllowDBNull = False
      Me.PrimaryKey = New Global.System.Data.DataColumn() {columnDescription}
    End Sub
  End Class

  Public Class GsRvt_ColumnsDataTable
    Inherits MappingDataTable

    Public Sub New()
      MyBase.New("GsRvt_Columns")
    End Sub
  End Class

  Public Class GsRvt_FramingDataTable
    Inherits MappingDataTable

    Public Sub New()
      MyBase.New("GsRvt_Framing")
    End Sub
  End Class
End Class
