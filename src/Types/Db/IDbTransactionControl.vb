Namespace Global.CommonClassLib.Types.Db
  ''' <summary> トランザクション制御 </summary>
  Public Interface IDbTransactionControl
    Sub Begin()
    Sub Begin(ByVal level As IsolationLevel)
    Sub Commit()
    Sub Rollback()
    ''' <summary>
    ''' True between Begin and either Commit or Rollback, as DbTests checks.
    ''' </summary>
    Function HaveBegun() As Boolean
  End Interface
End Namespace
