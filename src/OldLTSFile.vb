''' <summary>
''' Holds three measurement slots, indices 0 to 2, each Nothing until assigned.
''' </summary>
Public Class OldLTSFile
    Public Measurement(2) As OldLTSFileMeasurement
End Class
