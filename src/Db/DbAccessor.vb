' Groups the database accessors built from the initialization info. Only a PostgreSQL accessor
' exists, created unopened in the constructor from the Postgres host, port, user, password and
' database name.
Namespace Db
  Public Class DbAccessor

    ''' <summary> PostgreSQLアクセサ </summary>
    Protected _PostgreSQL As PostgreSQLDbAccessor
    Public Overridable ReadOnly Property PostgreSQL As PostgreSQLDbAccessor
      Get
        Return _PostgreSQL
      End Get
    End Property


    ''' <summary> コンストラクタ </summary>
    Friend Sub New(ByVal aInitParam As Initialize.InitializingInfo)
      Me._PostgreSQL = New PostgreSQLDbAccessor(
                                aInitParam.Postgres.IpAddress, aInitParam.Postgres.Port, aInitParam.Postgres.UserName _
                              , aInitParam.Postgres.Password, aInitParam.Postgres.DbName)
    End Sub

  End Class
End Namespace
