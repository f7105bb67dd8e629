Namespace Global.CommonClassLib.Types
  ''' <summary> 仮想データテーブルの基底 </summary>
  Public MustInherit Class VirtualDataTableType

    ''' <summary>テーブル毎にカラム構造を設定する</summary>
    Protected MustOverride Sub SetColumns(ByRef aMyColumns As DataColumnCollection)

    Public Sub New(ByVal aTableName As String)
      Me._TableName = aTableName
    End Sub

    Private _TableName As String
    Public ReadOnly Property TableName As String
      Get
        Return Me._TableName
      End Get
    End Property

    Private _MyDataTable As DataTable = Nothing
    Public Property MyDataTable As DataTable
      Get
        Return Me._MyDataTable
      End Get
      Protected Set(value As DataTable)
        Me._MyDataTable = value
      End Set
    End Property

    ''' <summary>
    ''' NewRow sets this flag; a subclass may reset it together with MyDataTable to drop the table.
    ''' </summary>
    Protected Created As Boolean = False
    Public ReadOnly Property IsCreated As Boolean
      Get
        Return Me.Created
      End Get
    End Property

    ''' <summary> A new row of the table; when none is created yet, the table is first laid out by SetColumns. </summary>
    Public Function NewRow() As DataRow
      ' The table is built lazily on the first NewRow. Later calls reuse it, so SetColumns runs
      ' once per table.
      If Me.IsCreated = False Then
        Dim newDataTable As New DataTable(Me.TableName)
        Me.SetColumns(newDataTable.Columns)
        Me.MyDataTable = newDataTable
        Me.Created = True
      End If

      ' The row is detached; it joins the table only through addRow. Calling addRow before any
      ' NewRow fails, because MyDataTable is still Nothing.
      Return Me.MyDataTable.NewRow()
    End Function

    Public Sub addRow(ByVal aRow As DataRow)
      Me.MyDataTable.Rows.Add(aRow)
    End Sub

  End Class
End Namespace
