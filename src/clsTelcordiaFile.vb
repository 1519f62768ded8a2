''' <summary>
''' Reads a Telcordia .sor trace into a TraceFile and writes the loaded trace as a .sor.
''' </summary>
Public Class clsTelcordiaFile
    Public Function loadTelcordiaTrace(ByVal Trace As TraceFile) As Boolean
        Throw New NotImplementedException
    End Function

    Public Sub SaveTelcordiaFile(ByVal FilePath As String)
        Throw New NotImplementedException
    End Sub
End Class
