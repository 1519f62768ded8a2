''' <summary>
''' Holds one event's distance and three loss figures, the text labels shown for them, per-criterion
''' pass flags and an index, all as public fields with no logic.
''' </summary>
Public Class EventTableEntry
    Public Distance As Double
    Public SpliceLoss As Double
    Public TwoPointLoss As Double
    Public DbPerKmLoss As Double
    Public EventType As String
    Public Label_Pass As String
    Public Label_Distance As String
    Public Label_Splice As String
    Public Label_TwoPoint As String
    Public Label_DbPerKm As String
    Public Label_Type As String

    Public Pass As Boolean
    Public Pass_Splice As Boolean
    Public Pass_DbPerKm As Boolean
    Public Pass_TwoPoint As Boolean
    Public Pass_ORL As Boolean
    Public Index As Integer
End Class
