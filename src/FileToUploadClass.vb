''' <summary>
''' Describes one resource file to upload: its full path, display text, byte length and the command
''' code sent before it.
''' </summary>
Public Class FileToUploadClass
    Public path As String
    Public description As String
    Public size As Integer
    Public command As Integer
End Class
