' Binds a DataTable to one CSV file and moves data both ways. FromCSV rebuilds the table from the
' file, taking column names from its header line and each later record as a row. ToCSV writes the
' current table back, with or without a header. Derived classes only declare their columns through
' SetOriginalColumns, which SetColumns calls after clearing the collection.
Imports System.Data
Imports CommonClassLib.Types

Imports CommonClassLib.WindowsFile

Namespace Csv.Datas
  ''' <summary> CSVのデータテーブル </summary>
  Public MustInherit Class CsvData
    Inherits VirtualDataTableType

    ''' <summary>テーブル毎にカラム構造を返す</summary>
    Protected MustOverride Sub SetOriginalColumns(ByRef aMyColumns As DataColumnCollection)

    ''' <summary>コンストラクタ</summary>
    Public Sub New(ByVal aTableName As String, ByVal aCSVFile As FileControl)
      MyBase.New(aTableName)
      Me._CSVFile = aCSVFile
    End Sub

    ''' <summary>処理対象CSVファイル</summary>
    Private _CSVFile As FileControl = Nothing
    Public ReadOnly Property CSVFile As FileControl
      Get
        Return Me._CSVFile
      End Get
    End Property

    Protected NotOverridable Overrides Sub SetColumns(ByRef aMyColumns As DataColumnCollection)

      With aMyColumns
        'カラム一覧に項目を追加
        .Clear()
        Me.SetOriginalColumns(aMyColumns)

      End With

    End Sub

    ''' <summary>CSVからDataTableへ読み込み</summary>
    Public Overridable Sub FromCSV()
      ' Any earlier table is dropped first, so if reading fails the object is left uncreated
      ' rather than holding old data.
      If MyBase.IsCreated = True Then
        MyBase.MyDataTable = Nothing
        MyBase.Created = False

      End If

      Dim newDataTable As DataTable = New DataTable(MyBase.TableName)
      Try
        Using CSVReader As CSVReader = New CSVReader(Me.CSVFile)
          Try
            'カラム作成
            newDataTable.Columns.Clear()
            ' ReadHeader and ReadDetails each reopen the file, and ReadDetails skips the header
            ' line itself, so the columns here come from the file rather than from
            ' SetOriginalColumns.
            CSVReader.ReadHeader(newDataTable)

            newDataTable.Rows.Clear()
            CSVReader.ReadDetails(newDataTable)

            ' Assigned only after both reads succeed, so a partly read table is not published.
            MyBase.MyDataTable = newDataTable
            MyBase.Created = True

          Catch ex As Exception
            Throw ex

          End Try
        End Using

      Catch ex As Exception
        Throw ex

      Finally
        newDataTable = Nothing

      End Try

    End Sub

    ''' <summary>DataTableからCSV書き込み</summary>
    Public Overridable Sub ToCSV(ByVal aHeaderOutput As Boolean)
      Using CSVCreater As CSVCreater = New CSVCreater(Me.CSVFile)

        Try
          With CSVCreater
            .Create()

            ' Create and Complete are called whether or not a table exists; only the header and
            ' detail writes are skipped.
            If MyBase.IsCreated = True Then
              If aHeaderOutput = True Then
                'ヘッダー行を書き込むか否か
                .WriteHeader(MyBase.MyDataTable)
              End If

              .WriteDetails(MyBase.MyDataTable)

            Else
              ' DataTableが用意されていない
            End If

            .Complete()
          End With

        Catch ex As Exception
          Throw ex

        End Try
      End Using

    End Sub
  End Class
End Namespace
