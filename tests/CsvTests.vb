Imports System.IO
Imports CommonClassLib.Accessor.Csv
Imports CommonClassLib.Accessor.Csv.Datas
Imports CommonClassLib.WindowsFile

''' <summary> The CSV reading and writing, on files in a folder of their own. </summary>
Public Class CsvTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit makes a new instance for every test, so each test gets its own empty temporary folder,
  ''' which Dispose deletes with its contents.
  ''' </summary>
  Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName
  Private ReadOnly path As String = IO.Path.Combine(folder, "data.csv")

  Public Class TestCsv
    Inherits CsvData
    Private ReadOnly columns As String()

    ''' <summary>
    ''' An empty columns list is allowed; FromCSV takes its columns from the file header anyway.
    ''' </summary>
    Public Sub New(path As String, ParamArray columns As String())
      MyBase.New("test", New FileControl(path))
      Me.columns = columns
    End Sub

    Protected Overrides Sub SetOriginalColumns(ByRef aMyColumns As DataColumnCollection)
      For Each column As String In columns
        aMyColumns.Add(column)
      Next
    End Sub
  End Class

  Public Class Priced
    Public id As Integer?
    Public name As String
    Public price As Double?
    Public at As DateTime?
  End Class

  Public Class PricedCsvAccessor
    Inherits CsvAccessor(Of Priced)

    Public Sub New(path As String)
      MyBase.New(New TestCsv(path, "id", "name", "price", "at"))
    End Sub

    Protected Overrides Function getDataRowForOutput(data As Priced) As DataRow
      Dim row As DataRow = CsvData.NewRow()
      row("id") = NullableOfIntegerCheckNull(data.id)
      row("name") = StringCheckNullOrEmpty(data.name)
      row("price") = NullableOfDoubleCheckNull(data.price)
      row("at") = NullableOfDateTimeCheckNull(data.at)
      Return row
    End Function
  End Class

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(folder, True)
  End Sub

  <Fact>
  Public Sub FromCsvTakesColumnsFromTheHeaderAndFitsEachRowToThem()
    ' The given column "id" is ignored and the header decides the columns. The quoted "a,b" keeps
    ' its comma, the short row gets DBNull in the missing field, the extra field "extra" is
    ' dropped, and a trailing comma gives an empty string rather than DBNull.
    File.WriteAllLines(path, {"code,label,memo", "1,""a,b"",x", "2,short", "3,c,d,extra", "4,e,"})
    Dim csv As New TestCsv(path, "id")
    csv.FromCSV()

    Dim table As DataTable = csv.MyDataTable
    Assert.Equal({"code", "label", "memo"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    Assert.Equal({"1", "a,b", "x"}, table.Rows(0).ItemArray)
    Assert.Equal({"2", "short", DBNull.Value}, table.Rows(1).ItemArray)
    Assert.Equal({"3", "c", "d"}, table.Rows(2).ItemArray)
    Assert.Equal({"4", "e", ""}, table.Rows(3).ItemArray)
  End Sub

  <Fact>
  Public Sub FromCsvThatFailsLeavesNoOldTable()
    File.WriteAllLines(path, {"code", "1"})
    Dim csv As New TestCsv(path)
    ' A first successful read leaves a table behind, so the failed read below has an old table it
    ' must discard.
    csv.FromCSV()
    File.Delete(path)

    Assert.Throws(Of FileNotFoundException)(Sub() csv.FromCSV())
    Assert.False(csv.IsCreated)
    ' After a failed FromCSV, the earlier table is gone rather than left with stale rows.
    Assert.Null(csv.MyDataTable)
  End Sub

  <Fact>
  Public Sub ToCsvWritesTheHeaderOnRequestAndEmptyFieldsForNulls()
    Dim csv As New TestCsv(path, "id", "name", "note")
    Dim row As DataRow = csv.NewRow()
    row("id") = "1"
    ' name is never set and note is set to Nothing; both are written as empty fields.
    row("note") = Nothing
    csv.addRow(row)

    ' False leaves out the header line, so the file holds only the data line.
    csv.ToCSV(False)
    Assert.Equal({"1,,"}, File.ReadAllLines(path))
    csv.ToCSV(True)
    Assert.Equal({"id,name,note", "1,,"}, File.ReadAllLines(path))

    ' A value with a comma, quotes and a line break must be quoted on output and read back
    ' unchanged by FromCSV.
    Dim name As String = "a,""b""" & Environment.NewLine & "c"
    row("name") = name
    csv.ToCSV(True)
    csv.FromCSV()
    Assert.Equal({"1", name, ""}, csv.MyDataTable.Rows.Cast(Of DataRow).Single().ItemArray)
  End Sub

  <Fact>
  Public Sub OutputCsvWritesAHeaderAndALineForEachItem()
    Dim accessor As New PricedCsvAccessor(path)
    accessor.OutputCSV(New List(Of Priced) From {
      New Priced With {.id = 1, .name = "pen", .price = 1.5, .at = #1/2/2024 3:04:05 PM#},
      New Priced()})

    ' The date is written as year/month/day with a 24-hour time, and an item with every field
    ' Nothing becomes a line of three commas.
    Assert.Equal({"id,name,price,at", "1,pen,1.5,2024/01/02 15:04:05", ",,,"}, File.ReadAllLines(path))
  End Sub

  <Fact>
  Public Sub OutputCsvOfNothingWritesNoFileAndOfAnEmptyListAnEmptyOne()
    Dim accessor As New PricedCsvAccessor(path)
    ' Nothing writes no file at all, while the empty list below creates a file with no content,
    ' not even a header.
    accessor.OutputCSV(Nothing)
    Assert.False(File.Exists(path))

    accessor.OutputCSV(New List(Of Priced))
    Assert.Equal("", File.ReadAllText(path))
  End Sub

End Class
