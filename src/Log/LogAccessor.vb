Namespace Log
  ''' <summary> ログ出力アクセサ: planned (see Accessor), no members yet </summary>
  Public Class LogAccessor
  End Class
End Namespace
