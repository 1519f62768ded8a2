''' <summary>
''' A plain record of one reading: its wavelength, its value and its status flags.
''' </summary>
Public Class OldLTSFileMeasurement
    Public Valid As Boolean
    Public Wavelength As Integer
    Public Measurement As Double
    Public dBm As Boolean
    Public Positive As Boolean
    Public AutoTest As Boolean
    Public OverRange As Boolean
End Class
