Imports CommonClassLib.Accessor.Db
Imports CommonClassLib.Initialize
Imports CommonClassLib.Types.Db
Imports CommonClassLib.Types.Db.Tables

''' <summary> The PostgreSQL accessor against the real server named by PGHOST, PGPORT, PGUSER, PGPASSWORD and PGDATABASE. </summary>
Public Class DbTests
  Implements IDisposable

  ''' <summary>
  ''' Each test has its own connection, so its TEMP tables belong to its own session and vanish with
  ''' it. That is why several tests can each create a temporary table named item.
  ''' </summary>
  Private ReadOnly db As PostgreSQLDbAccessor = Open()
  Private ReadOnly sql As IDbAccessor = db

  ''' <summary> The accessor as a caller builds it from settings, connected. </summary>
  Friend Shared Function Open() As PostgreSQLDbAccessor
    Dim info As New InitializingInfo()
    With info.Postgres
      .IpAddress = Setting("PGHOST", "localhost")
      .Port = CInt(Setting("PGPORT", "5432"))
      .UserName = Setting("PGUSER", "accessor")
      .Password = Setting("PGPASSWORD", "accessor")
      .DbName = Setting("PGDATABASE", "accessor_test")
    End With
    Dim postgres As PostgreSQLDbAccessor = New Accessor(info).Db.PostgreSQL
    postgres.Connect()
    Return postgres
  End Function

  Private Shared Function Setting(name As String, fallback As String) As String
    Return If(Environment.GetEnvironmentVariable(name), fallback)
  End Function

  Private Shared Function Param(type As FieldType.fieldTypes, value As Object) As FieldValueType
    Return New FieldValueType With {.field = New FieldType With {.types = type}, .value = value}
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Disconnect()
  End Sub

  <Fact>
  Public Sub ConnectGivesAnOpenStateAndDisconnectClosesIt()
    Assert.Equal(ConnectionState.Open, db.State())
    ' Dispose calls Disconnect once more after this test.
    db.Disconnect()
    Assert.Equal(ConnectionState.Closed, db.State())
  End Sub

  <Fact>
  Public Sub PlainSqlCountsRowsAndSelectsThem()
    sql.ExcuteSql("CREATE TEMP TABLE item (id integer, name text)")
    ' ExcuteSql returns the number of affected rows: 2 for this two-row INSERT.
    Assert.Equal(2, sql.ExcuteSql("INSERT INTO item VALUES (1, 'pen'), (2, 'ink')"))
    ' Rows are indexed from 0, so index 1 is the second row in id order, "ink".
    Assert.Equal("ink", CStr(sql.SelectBySql("SELECT name FROM item ORDER BY id")(1)("name")))
    ' A query with no matching rows gives an empty collection rather than Nothing.
    Assert.Empty(sql.SelectBySql("SELECT name FROM item WHERE id = 3"))
  End Sub

  <Fact>
  Public Sub EachFieldTypeIsSentAsItsColumnType()
    sql.ExcuteSql("CREATE TEMP TABLE typed (c text, l bigint, i integer, d double precision, dt date, ts timestamp, b boolean, n numeric)")
    ' In the order of FieldType.fieldTypes.
    Dim values As Object() = {"日本語, ok", 9000000000L, 42, 1.5, New DateOnly(2024, 1, 2), #1/2/2024 3:04:05 AM#, True, 12.34D}
    Dim params As New List(Of FieldValueType)
    For i As Integer = 0 To values.Length - 1
      ' Index i becomes the FieldType member at the same position, so value 0 is sent as charType
      ' and value 7 as numericType.
      params.Add(Param(CType(i, FieldType.fieldTypes), values(i)))
    Next

    Assert.Equal(1, sql.ExcuteSql("INSERT INTO typed VALUES (:parameter0, :parameter1, :parameter2, :parameter3, :parameter4, :parameter5, :parameter6, :parameter7)", params))
    ' The values come back as the same .NET types they were sent as, for example Long for bigint,
    ' DateOnly for date and Decimal for numeric; otherwise the arrays would not be equal.
    Assert.Equal(values, sql.SelectBySql("SELECT * FROM typed")(0).ItemArray)
    ' pg_typeof reports the type the server received for each parameter, so this checks that each
    ' FieldType is bound as its own SQL type; for example, doubleType arrives as double precision
    ' and not numeric.
    Dim types As DataRow = sql.SelectBySql("SELECT pg_typeof(:parameter0)::text, pg_typeof(:parameter1)::text, pg_typeof(:parameter2)::text, pg_typeof(:parameter3)::text, pg_typeof(:parameter4)::text, pg_typeof(:parameter5)::text, pg_typeof(:parameter6)::text, pg_typeof(:parameter7)::text FROM typed", params)(0)
    Assert.Equal({"text", "bigint", "integer", "double precision", "date", "timestamp without time zone", "boolean", "numeric"}, types.ItemArray)
  End Sub

  <Fact>
  Public Sub TransactionRollsBackOrCommitsWhatExcuteSqlDid()
    ' A real table is used rather than a TEMP one, because the check at the end reads it from a
    ' second connection, which cannot see another session's temporary tables. The DELETE clears
    ' rows left by earlier runs.
    sql.ExcuteSql("CREATE TABLE IF NOT EXISTS tran_item (id integer)")
    sql.ExcuteSql("DELETE FROM tran_item")
    Dim tran As IDbTransactionControl = db.Transaction()

    tran.Begin()
    Assert.True(tran.HaveBegun())
    sql.ExcuteSql("INSERT INTO tran_item VALUES (1)")
    ' The rollback discards the row with id 1.
    tran.Rollback()
    Assert.False(tran.HaveBegun())

    tran.Begin(IsolationLevel.Serializable)
    ' SHOW reads the level the server actually applied to the open transaction.
    Assert.Equal("serializable", CStr(sql.SelectBySql("SHOW transaction_isolation")(0)(0)))
    sql.ExcuteSql("INSERT INTO tran_item VALUES (2)")
    tran.Commit()
    Assert.False(tran.HaveBegun())

    Dim other As PostgreSQLDbAccessor = Open()
    ' The second connection sees exactly one row, id 2: the committed insert is visible and the
    ' rolled-back one is not.
    Assert.Equal(2, CInt(CType(other, IDbAccessor).SelectBySql("SELECT id FROM tran_item").Cast(Of DataRow).Single()("id")))
    other.Disconnect()
  End Sub

  Public Class Item
    Implements ITableDataSet
    Public id As Integer
    Public name As String

    Public Sub setValue(data As DataRow) Implements ITableDataSet.setValue
      id = CInt(data("id"))
      ' CStr on a NULL name throws InvalidCastException; the last test relies on this.
      name = CStr(data("name"))
    End Sub
  End Class

  Public Class ItemControler
    Inherits DataSetControler(Of Item)
  End Class

  <Fact>
  Public Sub ControlerFillsATypedListFromSelectedRows()
    sql.ExcuteSql("CREATE TEMP TABLE item (id integer, name text)")
    sql.ExcuteSql("INSERT INTO item VALUES (1, 'pen'), (2, 'ink'), (3, 'cap')")
    Dim items As IDataSetControler(Of Item) = New ItemControler()

    ' id < 3 keeps rows 1 and 2, so the list holds two items and index 1 is "ink".
    items.setData(sql.SelectBySql("SELECT * FROM item WHERE id < :parameter0 ORDER BY id", New List(Of FieldValueType) From {Param(FieldType.fieldTypes.intType, 3)}))
    Assert.Equal(2, items.getData().Count)
    Assert.Equal("ink", items.getData(1).name)
    items.clear()
    Assert.Empty(items.getData())
  End Sub

  <Fact>
  Public Sub ControlerIsEmptiedWhenARowFails()
    sql.ExcuteSql("CREATE TEMP TABLE item (id integer, name text)")
    sql.ExcuteSql("INSERT INTO item VALUES (1, 'pen')")
    Dim items As IDataSetControler(Of Item) = New ItemControler()
    ' The first setData fills the list with the pen row, so the failing call below has an earlier
    ' list to discard.
    items.setData(sql.SelectBySql("SELECT * FROM item"))

    sql.ExcuteSql("INSERT INTO item VALUES (2, NULL)")
    ' The second row's NULL name makes setValue throw. The list then holds neither the earlier pen
    ' row nor the first row of this selection.
    Assert.Throws(Of InvalidCastException)(Sub() items.setData(sql.SelectBySql("SELECT * FROM item ORDER BY id")))
    Assert.Empty(items.getData())
  End Sub

End Class
