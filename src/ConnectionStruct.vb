''' <summary>
''' Holds an instrument's model and version, its serial port name and baud rate, and a connected
''' flag.
''' </summary>
Public Structure ConnectionStruct
    Dim InstrumentModel As String
    Dim InstrumentVersion As Integer
    Dim PortName As String
    Dim BaudRate As Integer
    Dim Connected As Boolean
End Structure
