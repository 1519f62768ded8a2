' Reads the event table section of a trace's file text into the trace's LinkTable and EventTable,
' then orders EventTable by distance. Each line between the [EventTable] tags is split into six
' fields. Entries typed Link go to LinkTable and all others go to EventTable. A copy of the last
' Link entry is then appended to EventTable before an in-place selection sort puts it in ascending
' distance order.
Imports System
Imports System.Drawing.Printing
Imports ZedGraph
Imports CodersLab.Windows.Controls
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Event Functions"

    Public Function GetSecondaryEventsFromFile(ByRef Trace As TraceFile) As Boolean

        Dim StartIndex As Integer = 0
        Dim TempStr As String = ""

        ' If there is no section tag, the method returns False and leaves both tables as they
        ' were.
        StartIndex = Trace.FileString.IndexOf("[EventTable]")

        If StartIndex = -1 Then
            Return (False)
        End If

        TempStr = MyGetParam(Trace.FileString, "[EventTable]", "[/EventTable]")

        ' Splitting on CChar(vbNewLine) splits only on the carriage return, so every line after
        ' the first keeps its leading line feed; the length-one check below skips lines that hold
        ' only that character.
        Dim stemp() As String = TempStr.Split(CChar(vbNewLine))

        Dim line As String
        Dim separator() As String
        Dim event1 As EventTableEntry
        Dim event0 As EventTableEntry

        event0 = New EventTableEntry()

        For Each line In stemp
            If line = "" Then
                Continue For
            End If

            If line.Length = 1 Then
                Continue For
            End If

            separator = line.Split(CChar(","))
            event1 = New EventTableEntry()
            ' When the culture writes decimals with a comma, fields are pipe-delimited so that a
            ' value like 1,5 stays in one field.
            If System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                separator = line.Split(CChar("|"))
            Else
                separator = line.Split(CChar(","))
            End If

            event1.Index = CInt(Convert.ToDouble(separator(0)))
            event1.Label_Distance = separator(1)
            ' The regex keeps only digits, commas, carets and periods, so 12.345 followed by a
            ' unit becomes 12.345 before Double.Parse reads it with the current culture.
            event1.Distance = Double.Parse(System.Text.RegularExpressions.Regex.Replace(separator(1), "[^0-9,^.]", ""))
            event1.Label_Splice = separator(2)
            event1.Label_DbPerKm = separator(3)
            event1.Label_TwoPoint = separator(4)
            event1.Label_Type = separator(5)

            ' event0 gets a field-by-field copy rather than a reference, and each later Link
            ' overwrites it, so only the last Link survives.
            If event1.Label_Type = "Link" Then
                Trace.LinkTable.Add(event1)
                event0.Index = event1.Index
                event0.Label_Distance = event1.Label_Distance
                event0.Label_Splice = event1.Label_Splice
                event0.Label_DbPerKm = event1.Label_DbPerKm
                event0.Label_TwoPoint = event1.Label_TwoPoint
                event0.Label_Type = event1.Label_Type
                event0.Distance = event1.Distance
            Else
                Trace.EventTable.Add(event1)
                ' Reading stops once 100 non-link entries are stored, and any lines after that,
                ' Link lines included, are ignored.
                If Trace.EventTable.Count >= 100 Then Exit For
            End If
        Next

        ' The copied Link is added only when its Index is positive, and it is then sorted along
        ' with the other entries.
        If event0.Index > 0 Then
            Trace.EventTable.Add(event0)
        End If

        Dim i As Integer
        Dim f As Integer
        ' Each pass finds the smallest distance among positions i through Count and swaps it into
        ' position i. For distances 3.2, 1.5 and 2.0, the first pass gives 1.5, 3.2, 2.0 and the
        ' second gives 1.5, 2.0, 3.2.
        For i = 1 To Trace.EventTable.Count - 1
            Dim loMin As Integer = 999
            Dim mindist As Double = 999
            For f = i To Trace.EventTable.Count
                ' The sort key comes from the label minus its last two characters, not from the
                ' Distance field. Because mindist starts at 999, only distances below 999 can be
                ' chosen.
                Dim mydist As Double = CDbl(Trace.EventTable.Item(f).Label_Distance.ToString.Substring(0, Trace.EventTable.Item(f).Label_Distance.ToString.Length - 2))
                If mydist < mindist Then
                    mindist = mydist
                    loMin = f
                End If
            Next
            If loMin <> i Then

                ' The swap copies every field through a temporary entry, so the entry objects stay
                ' at their positions and only their contents move.
                Dim eventtmp As New EventTableEntry()
                eventtmp.Label_Distance = Trace.EventTable.Item(i).Label_Distance
                eventtmp.Label_Splice = Trace.EventTable.Item(i).Label_Splice
                eventtmp.Label_DbPerKm = Trace.EventTable.Item(i).Label_DbPerKm
                eventtmp.Label_TwoPoint = Trace.EventTable.Item(i).Label_TwoPoint
                eventtmp.Label_Type = Trace.EventTable.Item(i).Label_Type
                eventtmp.Index = Trace.EventTable.Item(i).Index
                eventtmp.Distance = Trace.EventTable.Item(i).Distance

                Trace.EventTable.Item(i).Label_Distance = Trace.EventTable.Item(loMin).Label_Distance
                Trace.EventTable.Item(i).Label_Splice = Trace.EventTable.Item(loMin).Label_Splice
                Trace.EventTable.Item(i).Label_DbPerKm = Trace.EventTable.Item(loMin).Label_DbPerKm
                Trace.EventTable.Item(i).Label_TwoPoint = Trace.EventTable.Item(loMin).Label_TwoPoint
                Trace.EventTable.Item(i).Label_Type = Trace.EventTable.Item(loMin).Label_Type
                Trace.EventTable.Item(i).Index = Trace.EventTable.Item(loMin).Index
                Trace.EventTable.Item(i).Distance = Trace.EventTable.Item(loMin).Distance

                Trace.EventTable.Item(loMin).Label_Distance = eventtmp.Label_Distance
                Trace.EventTable.Item(loMin).Label_Splice = eventtmp.Label_Splice
                Trace.EventTable.Item(loMin).Label_DbPerKm = eventtmp.Label_DbPerKm
                Trace.EventTable.Item(loMin).Label_TwoPoint = eventtmp.Label_TwoPoint
                Trace.EventTable.Item(loMin).Label_Type = eventtmp.Label_Type
                Trace.EventTable.Item(loMin).Index = eventtmp.Index
                Trace.EventTable.Item(loMin).Distance = eventtmp.Distance

            End If

        Next

        ' True means only that the section was found, however many lines were parsed from it.
        Return (True)

    End Function

#End Region

End Class
