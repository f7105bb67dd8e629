Namespace Global.CommonClassLib.Initialize
  ''' <summary> アクセサ初期化パラメータ </summary>
  Public Class InitializingInfo
    ''' <summary>
    ''' It is created together with the info object, so callers can fill its properties through With
    ''' info.Postgres directly.
    ''' </summary>
    Public Property Postgres As New PostgresInfo()

    ''' <summary> PostgreSQL接続設定 </summary>
    Public Class PostgresInfo
      ''' <summary>
      ''' The example and tests fill this from PGHOST, which defaults to the name localhost.
      ''' </summary>
      Public Property IpAddress As String
      Public Property Port As Integer
      Public Property UserName As String
      Public Property Password As String
      Public Property DbName As String
    End Class
  End Class
End Namespace
