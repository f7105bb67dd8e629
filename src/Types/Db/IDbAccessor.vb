Namespace Global.CommonClassLib.Types.Db
  ''' <summary> SQL実行 (PostgreSQLDbAccessor implements it with Protected Friend methods) </summary>
  Public Interface IDbAccessor
    Function SelectBySql(ByVal sql As String) As DataRowCollection
    Function SelectBySql(ByVal sql As String, ByVal parameters As List(Of FieldValueType)) As DataRowCollection
    Function ExcuteSql(ByVal sql As String) As Integer
    Function ExcuteSql(ByVal sql As String, ByVal parameters As List(Of FieldValueType)) As Integer
  End Interface
End Namespace
