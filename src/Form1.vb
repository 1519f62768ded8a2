' Declares plain data holders for trace files, a fixed-size trace record, report headers, spectrum
' files and scripts, plus a large byte buffer for accumulating incoming bytes. TraceFile keeps
' most measurement settings as strings and its thresholds as unsigned 16-bit values, and treats
' two traces as equal when their file paths match. MySerialPortWrapper appends bytes at
' WriteIndex, wrapping to zero near the end of its array. Callers can then read, remove or search
' those bytes, and removal shifts later bytes left and lowers WriteIndex.
Imports System.Drawing.Printing


Public Class TraceFile
    Public FilePath As String
    Public FileString As String
    Public IOR As String
    Public Range As String
    Public ScanMode As String
    Public dBPerKmSpace As String
    Public PulseWidth As String
    Public Wavelength As String
    Public dBOffset As String
    Public BackScatter As String
    Public CurrentAverage As String
    Public AverageMode As String
    Public DateTime As String
    Public TimeStamp As Date
    Public Resolution As String
    Public Node As TreeNode
    Public ScopeImageStream As New IO.MemoryStream
    Public EventTable As New Collection
    Public LinkTable As New Collection
    Public ASeries As Boolean
    Public ZeroOffset As Int32
    Public UserOffset As Double
    Public LossThresh As UInt16
    Public ReflThresh As UInt16
    Public EOFThresh As UInt16
    Public ORLThresh As UInt16
    Public LinkThresh As UInt16
    Public ORLThreshValid As Boolean
    Public LinkThreshValid As Boolean
    ''' <summary>
    ''' Resets the settings and thresholds only; FileString, TimeStamp, Resolution, UserOffset, the
    ''' image stream and both tables keep their current contents.
    ''' </summary>
    Public Sub Clear()

        Me.FilePath = Nothing
        Me.IOR = Nothing
        Me.Range = Nothing
        Me.ScanMode = Nothing
        Me.dBPerKmSpace = Nothing
        Me.PulseWidth = Nothing
        Me.Wavelength = Nothing
        Me.dBOffset = Nothing
        Me.BackScatter = Nothing
        Me.CurrentAverage = Nothing
        Me.AverageMode = Nothing
        Me.DateTime = Nothing
        Me.Node = Nothing
        Me.ASeries = False
        Me.ZeroOffset = 0
        Me.LossThresh = 0
        Me.ReflThresh = 0
        Me.EOFThresh = 0
        Me.ORLThresh = 0
        Me.LinkThresh = 0
        Me.ORLThreshValid = False
        Me.LinkThreshValid = False
    End Sub
    ''' <summary>
    ''' Calling Clear here starts every string setting as Nothing and every threshold at zero.
    ''' </summary>
    Sub New()
        Me.Clear()

    End Sub

    ''' <summary>
    ''' Two Nothing references are equal and one Nothing against a live trace is not; otherwise only
    ''' FilePath decides, and VB string equality treats Nothing as "", so a trace with FilePath
    ''' Nothing equals one with FilePath "".
    ''' </summary>
    Public Shared Operator =(ByVal Trace1 As TraceFile, ByVal Trace2 As TraceFile) As Boolean
        If Trace1 Is Nothing And Trace2 Is Nothing Then Return True
        If Trace1 Is Nothing And Trace2 IsNot Nothing Then Return False
        If Trace1 IsNot Nothing And Trace2 Is Nothing Then Return False
        If Trace1.FilePath Is Nothing And Trace2.FilePath Is Nothing Then Return True

        If Trace1.FilePath = Trace2.FilePath Then
            Return True
        Else
            Return False
        End If
    End Operator

    ''' <summary>
    ''' Defined as the negation of =, so Nothing handling and the FilePath rule are identical.
    ''' </summary>
    Public Shared Operator <>(ByVal Trace1 As TraceFile, ByVal Trace2 As TraceFile) As Boolean
        If Trace1 = Trace2 Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Copies the settings, thresholds and Node reference, but not FileString, TimeStamp,
    ''' Resolution, UserOffset or the image stream. Both tables are cleared and refilled in the
    ''' source's order by adding each of From's items.
    ''' </summary>
    Public Sub CopyFrom(ByVal From As TraceFile)
        Me.FilePath = From.FilePath
        Me.IOR = From.IOR
        Me.Range = From.Range
        Me.ScanMode = From.ScanMode
        Me.dBPerKmSpace = From.dBPerKmSpace
        Me.PulseWidth = From.PulseWidth
        Me.Wavelength = From.Wavelength
        Me.dBOffset = From.dBOffset
        Me.BackScatter = From.BackScatter
        Me.CurrentAverage = From.CurrentAverage
        Me.AverageMode = From.AverageMode
        Me.DateTime = From.DateTime
        Me.Node = From.Node
        Me.ASeries = From.ASeries
        Me.ZeroOffset = From.ZeroOffset
        Me.LossThresh = From.LossThresh
        Me.ReflThresh = From.ReflThresh
        Me.EOFThresh = From.EOFThresh
        Me.ORLThresh = From.ORLThresh
        Me.LinkThresh = From.LinkThresh
        Me.ORLThreshValid = From.ORLThreshValid
        Me.LinkThreshValid = From.LinkThreshValid
        Me.EventTable.Clear()
        Dim ET As EventTableEntry
        ' The typed loop variable casts each item to EventTableEntry, so an item of another type
        ' throws InvalidCastException; LinkTable is read the same way below.
        For Each ET In From.EventTable
            Me.EventTable.Add(ET)
        Next

        Me.LinkTable.Clear()
        Dim LT As EventTableEntry
        For Each LT In From.LinkTable
            Me.LinkTable.Add(LT)
        Next



    End Sub

End Class
''' <summary>
''' Data has 4064 points and InternalName 15 characters, since VB array bounds are inclusive upper
''' indexes.
''' </summary>
Public Class NXGNTrace8k
    Public Data(4063) As Double
    Public InternalName(14) As Char
    Public PulseWidth As Byte
    Public Range As Byte
    Public IOR As UInt16
    Public CurrentAverage As UInt16
    Public Averages As UInt16
    Public ZeroOffset As UInt16
    Public Laser As UInt16
    Public Hour As Byte
    Public Minute As Byte
    Public Month As Byte
    Public Day As Byte
    Public Year As Byte
    Public TimeStamp As Date
End Class

''' <summary>
''' There is no constructor, so every field is Nothing until ClearAll sets it to an empty string.
''' </summary>
Public Class HeaderClass
    Public Description As String
    Public Company As String
    Public TestDate As String
    Public Customer As String
    Public Serial As String
    Public Model As String
    Public OperatorName As String
    Public CableID As String
    Public FiberID As String
    Public FiberType As String
    Public CableType As String
    Public LocationFrom As String
    Public LocationTo As String
    Public Notes As String

    Sub ClearAll()
        Me.Description = ""
        Me.Company = ""
        Me.TestDate = ""
        Me.Customer = ""
        Me.Serial = ""
        Me.Model = ""
        Me.OperatorName = ""
        Me.CableID = ""
        Me.FiberID = ""
        Me.FiberType = ""
        Me.CableType = ""
        Me.LocationFrom = ""
        Me.LocationTo = ""
        Me.Notes = ""
    End Sub
End Class
''' <summary>
''' Each array holds 91 values (indexes 0 to 90); HeaderData is not created here and stays Nothing
''' until assigned.
''' </summary>
Public Class OSAFile
    Public FilePath As String
    Public Name As String
    Public Timestamp As Date
    Public TotalPower As Double
    Public HighPowerFlag As Boolean
    Public HighResFlag As Boolean
    Public GraphDataX(90) As Double
    Public GraphDataY(90) As Double
    Public GraphDataZ(90) As Double
    Public Frequency(90) As Double
    Public Min(90) As Double
    Public Max(90) As Double
    Public Avg(90) As Double
    Public HeaderData As HeaderClass
End Class
Public Class Script
    Public ScriptText As String
    Public Sub1Text As String
    Public Sub2Text As String
    Public Sub3Text As String
    Public RunScript() As Object
End Class
''' <summary>
''' Buffer holds 10000001 bytes; WriteIndex is the next slot Add writes and the upper limit IndexOf
''' scans from.
''' </summary>
Public Class MySerialPortWrapper

    Public Buffer(10000000) As Byte
    Public WriteIndex As Integer
    Sub New()
        Array.Clear(Buffer, 0, Buffer.Length)
        WriteIndex = 0
    End Sub

    ''' <summary>
    ''' Writes at WriteIndex, then wraps to 0 once the index reaches Length - 1. For example,
    ''' writing at 9999999 makes it 10000000, which resets it to 0, so the final slot is never
    ''' written by Add.
    ''' </summary>
    Sub Add(ByVal value As Byte)
        Buffer(WriteIndex) = value
        WriteIndex += 1
        If WriteIndex >= Buffer.Length - 1 Then
            WriteIndex = 0
        End If

    End Sub
    ''' <summary>
    ''' Uses the same wrap rule, but stops at the wrap: with WriteIndex at 9999998 and five values,
    ''' two are stored, WriteIndex becomes 0 and the other three are dropped.
    ''' </summary>
    Sub Add(ByVal values() As Byte)
        Dim i As Integer
        For i = 0 To values.Length - 1
            Buffer(WriteIndex) = values(i)
            WriteIndex += 1
            If WriteIndex >= Buffer.Length - 1 Then
                WriteIndex = 0
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads any position regardless of WriteIndex; an index past the array end throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Function Read(ByVal index As UInt32) As Byte
        Return Buffer(index)
    End Function
    ''' <summary>
    ''' Returns count bytes starting at index, and slots past the array end stay zero. For example,
    ''' index 9999998 with count 5 copies three bytes and leaves the last two zero.
    ''' </summary>
    Function Read(ByVal index As UInt32, ByVal count As UInt32) As Byte()
        Dim Result(count - 1) As Byte
        Dim i As Integer
        For i = 0 To Result.Length - 1
            If index + i > Buffer.Length - 1 Then Exit For
            Result(i) = Buffer(index + i)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Shifts every byte after index one place left and lowers WriteIndex by one, not below zero.
    ''' The last array byte keeps its old value because the shifted copy ends one slot short.
    ''' </summary>
    Sub Remove(ByVal index As UInt32)
        Dim temp(Buffer.Length - index - 2) As Byte
        Array.ConstrainedCopy(Buffer, index + 1, temp, 0, temp.Length)
        temp.CopyTo(Buffer, index)
        WriteIndex -= 1
        If WriteIndex < 0 Then
            WriteIndex = 0
        End If

    End Sub
    ''' <summary>
    ''' Removes the inclusive range startIndex..endIndex. For example, start 2 and end 4 give Count
    ''' 3, so bytes from position 5 onward move down to position 2 and WriteIndex drops by 3,
    ''' clamped at zero.
    ''' </summary>
    Sub Remove(ByVal startIndex As UInt32, ByVal endIndex As UInt32)
        Dim Count = endIndex - startIndex + 1
        Dim temp(Buffer.Length - startIndex - Count - 1) As Byte
        Array.ConstrainedCopy(Buffer, endIndex + 1, temp, 0, temp.Length)
        temp.CopyTo(Buffer, startIndex)
        WriteIndex -= Count
        If WriteIndex < 0 Then
            WriteIndex = 0
        End If

    End Sub
    Sub Clear()
        Array.Clear(Buffer, 0, Buffer.Length)
        WriteIndex = 0
    End Sub
    ''' <summary>
    ''' Tries every start position from 0 through WriteIndex inclusive and returns the first full
    ''' match, or -1. A match may run past WriteIndex into older or zero bytes, and an empty pattern
    ''' matches at 0.
    ''' </summary>
    Function IndexOf(ByVal SearchString As Byte()) As Integer
        Dim Match As Boolean = True
        Dim I1, I2 As Integer
        For I1 = 0 To WriteIndex
            Match = True
            For I2 = 0 To SearchString.Length - 1
                If I1 + I2 > Buffer.Length - 1 Then
                    Match = False
                    Exit For
                End If
                If Not Buffer(I1 + I2) = SearchString(I2) Then
                    Match = False
                    Exit For
                End If
            Next
            If Match Then Return I1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Compares each character's AscW code with a byte, so characters above 255 never match.
    ''' </summary>
    Function IndexOf(ByVal SearchString As String) As Integer
        Dim Match As Boolean = True
        Dim I1, I2 As Integer
        For I1 = 0 To WriteIndex
            Match = True
            For I2 = 0 To SearchString.Length - 1
                If I1 + I2 > Buffer.Length - 1 Then
                    Match = False
                    Exit For
                End If
                If Not Buffer(I1 + I2) = AscW(SearchString(I2)) Then
                    Match = False
                    Exit For
                End If
            Next
            If Match Then Return I1
        Next
        Return -1
    End Function

    Public Function GetWriteIndex() As Integer
        Return WriteIndex
    End Function
End Class

''' <summary>
''' Unlike HeaderClass, the constructor calls Clear, so every field starts as an empty string rather
''' than Nothing.
''' </summary>
Public Class HeaderInfo
    Public JobNumber As String
    Public CompanyName As String
    Public Customer As String
    Public TestDate As String
    Public ModelNumber As String
    Public SerialNumber As String
    Public CableID As String
    Public FiberID As String
    Public OperatorName As String
    Public FiberType As String
    Public CableType As String
    Public LocationFrom As String
    Public LocationTo As String
    Public Notes As String
    Public Sub Clear()
        Me.JobNumber = ""
        Me.CompanyName = ""
        Me.Customer = ""
        Me.TestDate = ""
        Me.ModelNumber = ""
        Me.SerialNumber = ""
        Me.CableID = ""
        Me.FiberID = ""
        Me.OperatorName = ""
        Me.FiberType = ""
        Me.CableType = ""
        Me.LocationFrom = ""
        Me.LocationTo = ""
        Me.Notes = ""
    End Sub
    Sub New()
        Me.Clear()
    End Sub
End Class
