''' <summary> 
''' アクセサ
'''   アクセサはなるべく共有で使いまわして次の種類をサポート予定
'''   1. Database
'''   2. Csv
'''   3. ログ出力(SysLog)
''' </summary>
Public Class Accessor

  ''' <summary> 
  ''' アクセサが使用するClass
  ''' </summary>
  Protected _Db As Db.DbAccessor
  Public Overridable ReadOnly Property Db() As Db.DbAccessor
    Get
      Return _Db
    End Get
  End Property

  Protected _Log As Log.LogAccessor
  Public Overridable ReadOnly Property Log As Log.LogAccessor
    Get
      Return _Log
    End Get
  End Property

  ''' <summary> 
  ''' アクセサ初期化パラメータを元にインスタンス生成
  '''   アクセサ初期化パラメータは設定ファイルとかから取得すると思う
  ''' </summary>
  ''' <param name="aInitParam"></param>
  Public Sub New(aInitParam As Initialize.InitializingInfo)
    ' This builds the database accessor from the same settings; the PostgreSQL connection object
    ' exists afterwards but is not yet open.
    Me._Db = New Db.DbAccessor(aInitParam)
  End Sub

End Class
