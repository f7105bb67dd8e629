Imports System.Data
Imports CommonClassLib.WindowsFile

Imports CommonClassLib

Namespace Csv
  ''' <summary>
  ''' CSV書き込みクラス
  ''' </summary>
  Friend Class CSVCreater
    Inherits FileCreater

    'コンストラクタ
    Protected Friend Sub New(ByVal aCreateCSVFile As FileControl)
      MyBase.New(aCreateCSVFile)
    End Sub


    Protected Friend Overridable Sub WriteHeader(ByVal aTable As DataTable)
      ' A table with no columns writes nothing, not even an empty line.
      If aTable.Columns.Count = 0 Then
        Return

      End If

      Dim columnNames As ArrayList = New ArrayList()

      Try
        'ヘッダーに列名を書き込む
        Dim column As DataColumn = Nothing
        For Each column In aTable.Columns
          columnNames.Add(Me.QuoteField(column.ColumnName))
        Next

        Dim strForOutput As String() = CType(columnNames.ToArray(GetType(String)), String())
        ' Names are joined in column order, quoted as QuoteField says.
        Dim strWriteLine As String = String.Join(",", strForOutput)

        MyBase.WriteLine(strWriteLine)

      Catch ex As Exception
        Throw ex
      Finally
        '終了処理
        columnNames = Nothing
      End Try

    End Sub

    Protected Friend Overridable Sub WriteDetails(ByVal aTable As DataTable)
      ' With no rows nothing is written here, although a header may already be in the file.
      If aTable.Rows.Count = 0 Then
        Return
      End If

      Dim row As DataRow = Nothing
      For Each row In aTable.Rows

        Dim itemDatas As ArrayList = New ArrayList()

        Try
          Dim column As DataColumn = Nothing
          For Each column In aTable.Columns
            'データ行に項目を書き込む
            Dim itemData As Object = row.Item(column.ColumnName)
            ' DBNull and Nothing both become empty fields, so when read back they return as empty
            ' strings.
            If (IsDBNull(itemData) = False) AndAlso (IsNothing(itemData) = False) Then
              itemDatas.Add(Me.QuoteField(CType(itemData, String)))
            Else
              itemDatas.Add(String.Empty)
            End If
          Next

          'String配列化する
          Dim strForOutput As String() = CType(itemDatas.ToArray(GetType(String)), String())
          Dim strWriteLine As String = String.Join(",", strForOutput)

          MyBase.WriteLine(strWriteLine)

        Catch ex As Exception
          Throw ex

        Finally
          '終了処理
          itemDatas = Nothing
        End Try

      Next

    End Sub

    ''' <summary>
    ''' A field holding a comma, a quote or a line break is quoted, with its quotes doubled, so that
    ''' it reads back as one field.
    ''' </summary>
    Private Function QuoteField(ByVal aValue As String) As String
      If aValue.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then
        Return aValue
      End If
      Return """" & aValue.Replace("""", """""") & """"
    End Function

  End Class


  ''' <summary>
  ''' CSV読み込みクラス
  ''' </summary>
  Friend Class CSVReader
    Inherits FileReader

    'コンストラクタ
    Protected Friend Sub New(ByVal aReadCSVFile As FileControl)
      MyBase.New(aReadCSVFile)
    End Sub


    Protected Friend Overridable Sub ReadHeader(ByRef aTargetTable As DataTable)
      If MyBase.IsOpened = True Then
        ' The file is reopened so that the header always comes from the first line, whatever was
        ' read before.
        MyBase.EndRead()
      End If

      MyBase.BeginRead()
      Try
        'ヘッダ行からカラム名を読み込み
        Dim strReadLine As String = Me.ReadRecord()
        ' If the line read is Nothing, SplitCSVString returns Nothing and the loop below throws.
        Dim strSplitValues As String() = Me.SplitCSVString(strReadLine)

        With aTargetTable
          ' Old columns are dropped, so the columns are exactly the header fields in order. A
          ' duplicate name throws.
          .Columns.Clear()
          Dim columnName As String = Nothing
          For Each columnName In strSplitValues
            'テーブルにカラム追加
            .Columns.Add(New DataColumn(columnName))
          Next
        End With

      Catch ex As Exception
        Throw ex

      Finally
        MyBase.EndRead()

      End Try

    End Sub

    Protected Friend Overridable Sub ReadDetails(ByRef aTargetTable As DataTable)
      If MyBase.IsOpened = True Then
        MyBase.EndRead()
      End If

      ' Reading restarts at the top, so the header line has to be skipped again.
      MyBase.BeginRead()
      Try
        'ヘッダー行は読み込まない
        Me.ReadRecord()

        With aTargetTable
          .Rows.Clear()
          Dim isEof As Boolean = False
          While (isEof = False)
            Dim strReadLine As String = Me.ReadRecord()

            If IsNothing(strReadLine) Then
              ' Reading ends at the first Nothing line. An empty line does not end it; it gives a
              ' row with an empty first field.
              isEof = True
            Else
              'カラム数に見合った文字数に分割する
              Dim strSplitValues As String() = Me.SplitCSVString(strReadLine)

              'テーブルに行追加
              Dim newRow As DataRow = .NewRow()
              Dim index As Integer = 0
              ' Fields past the column count are dropped and missing ones stay DBNull: with three
              ' columns, "a,b" leaves the third DBNull and "a,b,c,d" loses "d".
              For index = 0 To .Columns.Count - 1
                If index <= strSplitValues.Length - 1 Then

                  If IsNothing(strSplitValues(index)) Then
                    newRow(.Columns(index).ColumnName) = System.DBNull.Value
                  Else
                    newRow(.Columns(index).ColumnName) = strSplitValues(index)
                  End If

                Else
                  'CSVの列数がテーブルの列数に満たない
                End If
              Next

              .Rows.Add(newRow)
            End If
          End While

        End With

      Catch ex As Exception
        Throw ex

      Finally
        MyBase.EndRead()

      End Try

    End Sub


    ''' <summary>
    ''' Reads one record: while a quote is left open, the next line is joined to it, so that a quoted
    ''' field keeps its line breaks. Nothing at the end of the file.
    ''' </summary>
    Private Function ReadRecord() As String
      Dim record As String = MyBase.ReadLine()
      While (IsNothing(record) = False) AndAlso (record.Split(""""c).Length Mod 2 = 0)
        Dim nextLine As String = MyBase.ReadLine()
        If IsNothing(nextLine) Then
          Exit While
        End If
        record = record & Environment.NewLine & nextLine
      End While
      Return record
    End Function

    ''' <summary>
    ''' A quote toggles quoted mode, so commas inside quotes stay in the field. Outer quotes are
    ''' removed only when a field starts and ends with one, and the doubled quotes in it are undoubled.
    ''' For example, "x,y",z gives x,y and z, and "a,b," gives three fields.
    ''' </summary>
    Protected Overridable Function SplitCSVString(ByVal aTargetValue As String) As String()
      If IsNothing(aTargetValue) = True Then
        ' Nothing gives Nothing, while an empty string gives one empty field.
        Return Nothing
      End If

      Dim parts As ArrayList = New ArrayList()

      Try
        Dim index As Integer = 0
        Dim partStart As Integer = 0
        Dim inQuotes As Boolean = False
        Dim c As Char = Nothing

        While index < aTargetValue.Length
          c = aTargetValue.Chars(index)
          ' カンマでフィールドを区切る
          ' ただし、引用符の中にあるカンマは無視する
          If inQuotes = False AndAlso c = ","c Then

            '区切るまでの部分を追加する
            Dim part As String = aTargetValue.Substring(partStart, index - partStart)
            If (part.StartsWith("""") = True) AndAlso (part.EndsWith("""") = True) Then
              parts.Add(part.Substring(1, part.Length - 2).Replace("""""", """"))

            Else
              parts.Add(part)

            End If

            'フィールドの解析の開始位置を次の文字に変更する
            partStart = index + 1

          Else
            ' 引用符の開始と終了を判断
            If c = """"c Then
              inQuotes = Not inQuotes
            End If

          End If

          'インデックスを次に進める
          index += 1
        End While

        '最後に残った文字列を追加する
        If c = ","c Then
          ' 最後の文字がカンマなら空のフィールドを追加する
          parts.Add(String.Empty)
        Else
          Dim part As String = aTargetValue.Substring(partStart, index - partStart)
          If (part.StartsWith("""") = True) AndAlso (part.EndsWith("""") = True) Then
            parts.Add(part.Substring(1, part.Length - 2).Replace("""""", """"))
          Else
            parts.Add(part)
          End If
        End If

        '配列作成
        Dim results As String() = CType(parts.ToArray(GetType(String)), String())
        Return results

      Catch ex As Exception
        Throw ex

      Finally
        '終了処理
        parts = Nothing

      End Try

    End Function

  End Class

End Namespace
