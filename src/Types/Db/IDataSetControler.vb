Namespace Global.CommonClassLib.Types.Db
  ''' <summary> 検索結果の行から型付きリストを作る </summary>
  Public Interface IDataSetControler(Of T)
    Sub clear()
    ''' <summary>
    ''' If one row fails to convert, the call throws and the list is left empty, as DbTests asserts.
    ''' </summary>
    Sub setData(ByVal datas As DataRowCollection)
    Function getData() As List(Of T)
    Function getData(ByVal index As Integer) As T
  End Interface
End Namespace
