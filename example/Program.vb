Imports CommonClassLib.Accessor.Csv
Imports CommonClassLib.Accessor.Csv.Datas
Imports CommonClassLib.Initialize
Imports CommonClassLib.Types.Db
Imports CommonClassLib.Types.Db.Tables
Imports CommonClassLib.WindowsFile

''' <summary>
''' Reads items from a CSV file, stores them in PostgreSQL, loads them back and writes them to another
''' CSV file: dotnet run --project example -- input.csv output.csv
''' </summary>
Module Program

  ''' <summary> id,name,price </summary>
  Public Class ItemCsv
    Inherits CsvData

    ''' <summary>
    ''' The table is named "items" and reads from or writes to the file at path.
    ''' </summary>
    Public Sub New(ByVal path As String)
      MyBase.New("items", New FileControl(path))
    End Sub

    ''' <summary>
    ''' This column order is the header and field order that OutputCSV writes, as the header line in
    ''' CsvTests shows. FromCSV instead takes its columns from the file's own header line, so the
    ''' input file needs id, name and price headings for Main to find its fields.
    ''' </summary>
    Protected Overrides Sub SetOriginalColumns(ByRef aMyColumns As DataColumnCollection)
      aMyColumns.Add("id")
      aMyColumns.Add("name")
      aMyColumns.Add("price")
    End Sub
  End Class

  Public Class Item
    Implements ITableDataSet
    Public id As Integer?
    Public name As String
    Public price As Double?

    Public Sub setValue(ByVal data As DataRow) Implements ITableDataSet.setValue
      ' There is no DBNull check here, so a NULL id throws InvalidCastException; the example table
      ' makes id a primary key, so it is never NULL.
      id = CInt(data("id"))
      name = If(IsDBNull(data("name")), Nothing, CStr(data("name")))
      ' The CType to Double? gives the If a nullable type. Without it, If(…, Nothing, CDbl(…)) is
      ' typed Double and a NULL price would become 0 instead of Nothing.
      price = If(IsDBNull(data("price")), Nothing, CType(CDbl(data("price")), Double?))
    End Sub
  End Class

  ''' <summary>
  ''' It adds nothing to the base class, which builds one Item for each selected row through
  ''' setValue.
  ''' </summary>
  Public Class ItemControler
    Inherits Db.DataSetControler(Of Item)
  End Class

  Public Class ItemCsvAccessor
    Inherits CsvAccessor(Of Item)

    Public Sub New(ByVal path As String)
      MyBase.New(New ItemCsv(path))
    End Sub

    ''' <summary>
    ''' OutputCSV calls this once for each item. A Nothing field ends up as an empty CSV field, as
    ''' the ",,," line in CsvTests shows.
    ''' </summary>
    Protected Overrides Function getDataRowForOutput(ByVal item As Item) As DataRow
      Dim row As DataRow = CsvData.NewRow()
      row("id") = NullableOfIntegerCheckNull(item.id)
      row("name") = StringCheckNullOrEmpty(item.name)
      row("price") = NullableOfDoubleCheckNull(item.price)
      Return row
    End Function
  End Class

  Private Function Setting(ByVal name As String, ByVal fallback As String) As String
    ' The fallback is used only when the variable is unset; a variable that is set but empty is
    ' returned as an empty string.
    Return If(Environment.GetEnvironmentVariable(name), fallback)
  End Function

  Private Function Param(ByVal type As FieldType.fieldTypes, ByVal value As Object) As FieldValueType
    Return New FieldValueType With {.field = New FieldType With {.types = type}, .value = value}
  End Function

  ''' <summary> An empty CSV field is stored as NULL. </summary>
  Private Function NullIfEmpty(ByVal field As Object) As Object
    ' IsDBNull is tested first because CStr(DBNull.Value) would throw. OrElse skips the CStr in
    ' that case.
    If IsDBNull(field) OrElse CStr(field) = String.Empty Then
      Return DBNull.Value
    End If
    Return field
  End Function

  Function Main(ByVal args As String()) As Integer
    If args.Length <> 2 Then
      Console.Error.WriteLine("usage: dotnet run --project example -- <input.csv> <output.csv>")
      ' Exit code 2 marks wrong arguments; 0 is returned on success.
      Return 2
    End If

    ' 1. Read the input file.
    Dim input As New ItemCsv(args(0))
    ' The fields come back as strings. A row with fewer fields than the header gets DBNull in the
    ' missing ones, so a line "2,pen" has a NULL price.
    input.FromCSV()
    For Each row As DataRow In input.MyDataTable.Rows
      Console.WriteLine("read:   " & String.Join(",", row.ItemArray))
    Next

    ' 2. Store its rows in one transaction.
    Dim info As New InitializingInfo()
    With info.Postgres
      .IpAddress = Setting("PGHOST", "localhost")
      ' CInt throws on a PGPORT value that is not a number.
      .Port = CInt(Setting("PGPORT", "5432"))
      .UserName = Setting("PGUSER", "accessor")
      .Password = Setting("PGPASSWORD", "accessor")
      .DbName = Setting("PGDATABASE", "accessor_test")
    End With
    Dim postgres As Db.PostgreSQLDbAccessor = New Accessor(info).Db.PostgreSQL
    ' ExcuteSql and SelectBySql are reached through this interface variable rather than through
    ' postgres itself.
    Dim sql As IDbAccessor = postgres
    postgres.Connect()

    Dim tran As IDbTransactionControl = postgres.Transaction()
    tran.Begin()
    sql.ExcuteSql("CREATE TABLE IF NOT EXISTS example_item (id integer PRIMARY KEY, name text, price double precision)")
    ' The table is emptied first so that a second run with the same ids does not break the primary
    ' key.
    sql.ExcuteSql("DELETE FROM example_item")
    For Each row As DataRow In input.MyDataTable.Rows
      Dim price As Object = NullIfEmpty(row("price"))
      If Not IsDBNull(price) Then
        ' "1.5" becomes the Double 1.5. An empty field stays DBNull and is stored as NULL.
        price = CDbl(price)
      End If
      ' Each :parameterN is bound to entry N of the list, so the order of the three Param calls
      ' must match the placeholders.
      sql.ExcuteSql("INSERT INTO example_item (id, name, price) VALUES (:parameter0, :parameter1, :parameter2)", New List(Of FieldValueType) From {
                      Param(FieldType.fieldTypes.intType, CInt(row("id"))),
                      Param(FieldType.fieldTypes.charType, NullIfEmpty(row("name"))),
                      Param(FieldType.fieldTypes.doubleType, price)})
    Next
    ' Only after Commit can another connection see the rows; DbTests checks this with a second
    ' connection.
    tran.Commit()

    ' 3. Load them back into a typed list.
    Dim items As IDataSetControler(Of Item) = New ItemControler()
    ' ORDER BY id fixes the order of the typed list, and therefore the order of the lines in the
    ' output file.
    items.setData(sql.SelectBySql("SELECT id, name, price FROM example_item WHERE id >= :parameter0 ORDER BY id",
                                  New List(Of FieldValueType) From {Param(FieldType.fieldTypes.intType, 0)}))
    For Each item As Item In items.getData()
      Console.WriteLine("loaded: {0} {1} {2}", item.id, item.name, If(item.price.HasValue, item.price.ToString(), "(no price)"))
    Next

    ' 4. Write the list out.
    Dim output As New ItemCsvAccessor(args(1))
    ' Writes a header line and then one line per item. The file is overwritten if it exists.
    output.OutputCSV(items.getData())
    postgres.Disconnect()
    Console.WriteLine("wrote {0} rows to {1}", items.getData().Count, args(1))
    Return 0
  End Function

End Module
