' Turns a list of typed items into CSV output. Each item becomes a DataRow through the derived
' class's getDataRowForOutput, and the rows are added to the shared CsvData. CsvData then writes
' them after a header line. The Check helpers turn missing values into empty strings, so derived
' classes can fill row fields the same way.
Namespace Csv
  ''' <summary> CSV入出力アクセサを使用する場所に応じて各プロジェクトでImportsする </summary>
  Public MustInherit Class CsvAccessor(Of T)
    ''' <summary>
    ''' Called once for each item, in list order, by OutputCSV.
    ''' </summary>
    Protected MustOverride Function getDataRowForOutput(ByVal outputData As T) As System.Data.DataRow

    ''' <summary> CSVデータ </summary>
    Protected _CsvData As Datas.CsvData
    Public ReadOnly Property CsvData As Datas.CsvData
      Get
        Return Me._CsvData
      End Get
    End Property

    ''' <summary> コンストラクタ </summary>
    Public Sub New(ByVal csvData As Datas.CsvData)
      Me._CsvData = csvData
    End Sub

    ''' <summary> Nullがあればヌル文字に変換 </summary>
    Protected Function NullableOfIntegerCheckNull(target As Integer?) As String
      Dim strResult As String = Nothing
      If target.HasValue = False Then
        strResult = String.Empty
      Else
        strResult = CType(target, String)
      End If

      Return strResult
    End Function

    Public Shared Function NullableOfDoubleCheckNull(target As Double?) As String
      Dim strResult As String = Nothing
      If target.HasValue = False Then
        strResult = String.Empty
      Else
        strResult = CType(target, String)
      End If

      Return strResult
    End Function

    ''' <summary> Nothingであるか空文字であればヌル文字に変換 </summary>
    Protected Function StringCheckNullOrEmpty(target As String) As String
      Dim strResult As String = Nothing
      If String.IsNullOrEmpty(target) Then
        strResult = String.Empty
      Else
        strResult = target
      End If

      Return strResult
    End Function


    ''' <summary> Nullがあればヌル文字に変換 </summary>
    Protected Function NullableOfDateTimeCheckNull(target As DateTime?) As String
      Dim strResult As String = Nothing
      If target.HasValue = False Then
        strResult = String.Empty
      Else
        ' Only a present value is formatted; in this custom format the / and : stand for the
        ' current culture's date and time separators.
        strResult = CType(target, DateTime).ToString("yyyy/MM/dd HH:mm:ss")
      End If

      Return strResult
    End Function


    ''' <summary> CSV出力 </summary>
    Public Sub OutputCSV(ByVal outputDatas As List(Of T))
      Try
        ' A Nothing list writes nothing, not even the header, while an empty list still reaches
        ' ToCSV.
        If outputDatas Is Nothing Then
          Return
        End If

        With Me._CsvData
          For Each data As T In outputDatas
            .addRow(getDataRowForOutput(data))
          Next
          ' True asks ToCSV to write the header line before the detail rows.
          .ToCSV(True)
        End With
      Catch ex As Exception
        Throw ex
      End Try

    End Sub

  End Class

End Namespace
