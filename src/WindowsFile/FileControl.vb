Namespace Global.CommonClassLib.WindowsFile
  ''' <summary> 読み書きするファイル </summary>
  Public Class FileControl
    ''' <summary>
    ''' The path is only stored here; nothing is checked or opened, so a missing file shows up only
    ''' when a reader opens it.
    ''' </summary>
    Public Sub New(ByVal aFilePath As String)
      Me._FilePath = aFilePath
    End Sub

    Private _FilePath As String
    Public ReadOnly Property FilePath As String
      Get
        Return Me._FilePath
      End Get
    End Property
  End Class
End Namespace
