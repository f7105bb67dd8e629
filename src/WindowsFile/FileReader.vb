Namespace Global.CommonClassLib.WindowsFile
  ''' <summary> ファイル読み込み (UTF-8) </summary>
  Public Class FileReader
    Implements IDisposable

    Private _File As FileControl
    Private reader As IO.StreamReader = Nothing

    Public Sub New(ByVal aFile As FileControl)
      Me._File = aFile
    End Sub

    Public ReadOnly Property IsOpened As Boolean
      Get
        Return Me.reader IsNot Nothing
      End Get
    End Property

    Public Sub BeginRead()
      ' A missing file throws FileNotFoundException here. A leading UTF-8 byte order mark is
      ' skipped by the reader.
      Me.reader = New IO.StreamReader(Me._File.FilePath, Text.Encoding.UTF8)
    End Sub

    ''' <summary> Nothing at the end of the file </summary>
    Public Function ReadLine() As String
      ' BeginRead must come first, otherwise reader is Nothing. A line break of any kind ends a
      ' line and is not part of the returned text.
      Return Me.reader.ReadLine()
    End Function

    ''' <summary>
    ''' Setting reader back to Nothing makes IsOpened False and makes a repeated call harmless.
    ''' </summary>
    Public Sub EndRead()
      If Me.reader IsNot Nothing Then
        Me.reader.Dispose()
        Me.reader = Nothing
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.EndRead()
    End Sub
  End Class
End Namespace
