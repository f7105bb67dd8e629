Namespace Global.CommonClassLib.Types.Db
  ''' <summary> SQLパラメータの型 </summary>
  Public Class FieldType
    ''' <summary>
    ''' DbTests casts a list index to this enum, so the member order matters: 0 is charType and 7 is
    ''' numericType.
    ''' </summary>
    Public Enum fieldTypes
      charType
      longType
      intType
      doubleType
      dateType
      timestmpType
      boolType
      numericType
    End Enum

    Public types As fieldTypes
  End Class

  ''' <summary> SQLパラメータの型と値 </summary>
  Public Class FieldValueType
    Public field As FieldType
    Public value As Object
  End Class
End Namespace
