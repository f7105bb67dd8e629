' Wraps one Npgsql connection to run SQL against PostgreSQL. The constructor only builds the
' connection, and Connect and Disconnect open and close it. SelectBySql fills a new DataTable and
' returns its rows, and ExcuteSql runs statements and returns their row count. The same object
' acts as the transaction control: while a transaction begun through it is open, ExcuteSql
' attaches its commands to it, and Commit or Rollback ends it. Calls run as Connect, an optional
' Begin, the statements, Commit or Rollback, then Disconnect.
Imports System.Data
Imports System.Text
Imports Npgsql

Imports CommonClassLib.Types.Db
Imports CommonClassLib.Types.Db.Tables

Namespace Db
  Public Class PostgreSQLDbAccessor
    Implements IDbAccessor, IDbTransactionControl


    ''' <summary> データベースコネクション </summary>
    Protected con As NpgsqlConnection = Nothing
    ''' <summary> トランザクション </summary>
    Protected tran As NpgsqlTransaction = Nothing


    ''' <summary> コンストラクタ </summary>
    Protected Friend Sub New(ByVal aServerName As String, ByVal aPort As Integer, ByVal aUserId As String, ByVal aPassword As String, ByVal aDatabaseName As String)
      ' Values go into the connection string as given, and Encoding is fixed to UTF8.
      Dim builder As New System.Text.StringBuilder()

      With builder
        .AppendFormat("Server={0};", aServerName)
        .AppendFormat("Port={0};", aPort)
        .AppendFormat("User Id={0};", aUserId)
        .AppendFormat("Password={0};", aPassword)
        .AppendFormat("Database={0};", aDatabaseName)
        .AppendFormat("Encoding=UTF8")
      End With

      Me.con = New NpgsqlConnection(builder.ToString())
    End Sub


    '##############################################
    '###   IDbAccessor Implementation
    '##############################################
    Public Sub Connect()
      Me.con.Open()

    End Sub


    '''<summary>
    '''関数の説明：切断処理
    '''[機能]
    '''  データベースコネクションが
    ''' </summary>
    Public Sub Disconnect()
      Me.con.Close()

    End Sub


    ''' <summary> <para>
    '''概 要   ：SQL実行用メソッド
    '''構 文   ：Protected Friend Function SelectBySql(ByVal sql As String) As DataRowCollection
    '''</para> <para>
    '''機 能   ：引数で指定されたSQLを実行し、結果を返す。
    '''実行条件：-
    '''後処理  ：-
    '''</para>
    ''' </summary>
    Protected Friend Function SelectBySql(ByVal sql As String) As DataRowCollection Implements IDbAccessor.SelectBySql
      ' This command carries no transaction, even while one is open.
      Dim nComa As New NpgsqlCommand(sql, Me.con)
      Dim nDa As New NpgsqlDataAdapter(nComa)
      Dim daTable As New DataTable()

      ' Fill opens the connection itself when it is closed and closes it again, so selects also
      ' work before Connect.
      nDa.Fill(daTable)
      Return daTable.Rows

    End Function


    Protected Friend Function SelectBySql(ByVal sql As String, ByVal parameters As List(Of FieldValueType)) As DataRowCollection Implements IDbAccessor.SelectBySql
      Dim nComa As New NpgsqlCommand(sql, Me.con)
      ' parameters must not be Nothing, since ToArray is called on it directly; an empty list
      ' sends the SQL with no parameters.
      Dim params() As FieldValueType = parameters.ToArray()

      For i As Integer = 0 To params.Length - 1
        Dim p As FieldValueType = params(i)

        ' Parameter names follow list position, so the SQL must refer to parameter0, parameter1
        ' and so on; for example, the third entry binds as parameter2.
        Dim pname As String = String.Format("{0}{1}", "parameter", i)
        Dim ftype As DbType
        ' The field type picks the DbType; a type not listed here leaves ftype at DbType's zero
        ' value, AnsiString.
        Select Case p.field.types
          Case FieldType.fieldTypes.charType
            ftype = DbType.String
          Case FieldType.fieldTypes.longType
            ftype = DbType.Int64
          Case FieldType.fieldTypes.intType
            ftype = DbType.Int32
          Case FieldType.fieldTypes.doubleType
            ftype = DbType.Double
          Case FieldType.fieldTypes.dateType
            ftype = DbType.Date
          Case FieldType.fieldTypes.timestmpType
            ftype = DbType.DateTime2
          Case FieldType.fieldTypes.boolType
            ftype = DbType.Boolean
          Case FieldType.fieldTypes.numericType
            ftype = DbType.Decimal
        End Select

        nComa.Parameters.Add(New NpgsqlParameter(pname, ftype))
        nComa.Parameters.Item(pname).Value = p.value
      Next

      Dim nDa As New NpgsqlDataAdapter(nComa)
      Dim daTable As New DataTable()

      nDa.Fill(daTable)
      Return daTable.Rows

    End Function


    ''' <summary>実行系メソッド</summary>
    Protected Friend Function ExcuteSql(ByVal sql As String) As Integer Implements IDbAccessor.ExcuteSql
      'トランザクションの有無で処理を分ける
      Dim nComa As NpgsqlCommand
      If Me.tran Is Nothing Then
        nComa = New NpgsqlCommand(sql, Me.con)
      Else
        nComa = New NpgsqlCommand(sql, Me.con, tran)
      End If

      ' ExecuteNonQuery needs an open connection, so Connect must have been called first; it
      ' returns the number of affected rows.
      Return nComa.ExecuteNonQuery()

    End Function


    Protected Friend Function ExcuteSql(ByVal sql As String, ByVal parameters As List(Of FieldValueType)) As Integer Implements IDbAccessor.ExcuteSql
      'トランザクションの有無で処理を分ける
      Dim nComa As NpgsqlCommand
      If Me.tran Is Nothing Then
        nComa = New NpgsqlCommand(sql, Me.con)
      Else
        nComa = New NpgsqlCommand(sql, Me.con, tran)
      End If

      Dim params() As FieldValueType = parameters.ToArray()

      For i As Integer = 0 To params.Length - 1
        Dim p As FieldValueType = params(i)

        Dim pname As String = String.Format("{0}{1}", "parameter", i)
        Dim ftype As DbType
        Select Case p.field.types
          Case FieldType.fieldTypes.charType
            ftype = DbType.String
          Case FieldType.fieldTypes.longType
            ftype = DbType.Int64
          Case FieldType.fieldTypes.intType
            ftype = DbType.Int32
          Case FieldType.fieldTypes.doubleType
            ftype = DbType.Double
          Case FieldType.fieldTypes.dateType
            ftype = DbType.Date
          Case FieldType.fieldTypes.timestmpType
            ftype = DbType.DateTime2
          Case FieldType.fieldTypes.boolType
            ftype = DbType.Boolean
          Case FieldType.fieldTypes.numericType
            ftype = DbType.Decimal
        End Select

        nComa.Parameters.Add(New NpgsqlParameter(pname, ftype))
        nComa.Parameters.Item(pname).Value = p.value
      Next

      Return nComa.ExecuteNonQuery()

    End Function


    Public Function Transaction() As IDbTransactionControl
      ' Begin, Commit, Rollback and HaveBegun are Protected here, apart from the Begin overload
      ' that takes a level, so callers reach them through this interface view of the same object.
      Return Me
    End Function


    Public Function State() As ConnectionState
      Return Me.con.State
    End Function


    '##############################################
    '###   IDbTransactionControl Implementation
    '##############################################
    Protected Sub TransactionBegin() Implements IDbTransactionControl.Begin
      ' Later ExcuteSql calls join this transaction because they check tran.
      Me.tran = Me.con.BeginTransaction()
    End Sub


    Public Overloads Sub Begin(ByVal level As IsolationLevel) Implements IDbTransactionControl.Begin
      Me.tran = Me.con.BeginTransaction(level)
    End Sub


    ''' <summary> トランザクションに対するコネクション </summary>
    Public ReadOnly Property GetTransaction() As NpgsqlTransaction
      Get
        Return Me.tran
      End Get
    End Property

    ''' <summary> コネクション </summary>
    Public ReadOnly Property GetConnection() As NpgsqlConnection
      Get
        Return Me.con
      End Get
    End Property


    Protected Sub TransactionCommit() Implements IDbTransactionControl.Commit
      ' Clearing tran after Commit returns ExcuteSql to plain commands and makes HaveBegun false.
      ' Calling this without a begun transaction fails on the Nothing tran, and if Commit throws,
      ' tran stays set.
      Me.tran.Commit()
      Me.tran = Nothing
    End Sub


    Protected Sub TransactionRollback() Implements IDbTransactionControl.Rollback
      ' Same rules as commit: it must follow Begin, and tran is cleared only when Rollback
      ' succeeds.
      Me.tran.Rollback()
      Me.tran = Nothing
    End Sub


    Protected Function TransactionHaveBegun() As Boolean Implements IDbTransactionControl.HaveBegun
      Return (Not (Me.tran Is Nothing))
    End Function


    Public Shadows Function [GetType]() As System.Type
      ' Shadows hides Object.GetType only for references typed as this class, and then returns
      ' this class even for a derived instance; through an Object or interface reference the
      ' runtime type is still returned.
      Return GetType(PostgreSQLDbAccessor)
    End Function

  End Class
End Namespace
