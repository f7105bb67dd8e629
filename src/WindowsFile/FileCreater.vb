Namespace Global.CommonClassLib.WindowsFile
  ''' <summary> ファイル作成 (UTF-8, an existing file is overwritten) </summary>
  Public Class FileCreater
    Implements IDisposable

    Private _File As FileControl
    Private writer As IO.StreamWriter = Nothing

    Public Sub New(ByVal aFile As FileControl)
      Me._File = aFile
    End Sub

    Public Sub Create()
      ' False overwrites any existing file, and UTF8Encoding(False) writes no byte order mark.
      Me.writer = New IO.StreamWriter(Me._File.FilePath, False, New Text.UTF8Encoding(False))
    End Sub

    Public Sub WriteLine(ByVal aLine As String)
      ' Create must be called first; until then writer is Nothing.
      Me.writer.WriteLine(aLine)
    End Sub

    ''' <summary>
    ''' Disposing the writer flushes and closes the file. A second call does nothing, because writer
    ''' is reset to Nothing.
    ''' </summary>
    Public Sub Complete()
      If Me.writer IsNot Nothing Then
        Me.writer.Dispose()
        Me.writer = Nothing
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Complete()
    End Sub
  End Class
End Namespace
