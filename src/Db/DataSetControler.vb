' Holds a query result as a list of typed row objects. setData turns each DataRow into a new T
' through its setValue, and getData hands back the whole list or one item of it.
Imports System.Data
Imports CommonClassLib.Types.Db
Imports CommonClassLib.Types.Db.Tables

Namespace Db

  ' DaoControllerの基底
  '   各プロジェクトには、このクラスを継承したDaoControllerが作られる
  '   T型はTableDataSet<Table, Key>を継承している必要がある
  Public MustInherit Class DataSetControler(Of T As {ITableDataSet, New})
    Implements IDataSetControler(Of T)

    Protected dataSet As New List(Of T)()

    Protected Sub New()
      Me.clear()
    End Sub

    Public Sub clear() Implements IDataSetControler(Of T).clear
      Me.dataSet = New List(Of T)
    End Sub

    Overloads Protected Friend Sub setData(ByVal datas As DataRowCollection) Implements IDataSetControler(Of T).setData
      Try
        Me.clear()

        For Each data As DataRow In datas
          Dim tableDataSet As T = New T()
          tableDataSet.setValue(data)
          Me.dataSet.Add(tableDataSet)
        Next

      Catch ex As Exception
        ' Clearing on failure leaves no half-converted list behind before the error is rethrown.
        Me.clear()
        Throw ex

      End Try
    End Sub

    Overloads Public Function getData() As List(Of T) Implements IDataSetControler(Of T).getData
      ' Returns the live list; a later setData or clear replaces the field, and callers keep the
      ' old list.
      Return Me.dataSet
    End Function

    Overloads Protected Function getData(ByVal index As Integer) As T Implements IDataSetControler(Of T).getData
      Return dataSet(index)
    End Function

  End Class
End Namespace
