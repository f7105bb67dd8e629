Namespace Global.CommonClassLib.Types.Db.Tables
  ''' <summary> テーブルの1行 (DataSetControler(Of T) builds one for each row) </summary>
  Public Interface ITableDataSet
    Sub setValue(ByVal data As DataRow)
  End Interface
End Namespace
