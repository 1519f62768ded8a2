Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports System.IO

Imports System.Runtime.InteropServices

Imports System.Threading
Imports System.Threading.Thread

Imports ZedGraph


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Any wavelength not listed here falls through, and the function returns 0.
    ''' </summary>
    Public Function _7000A_GetEventAttenuationCoefficient() As Int16

        'SOR Version 210 (.sor) does not have an attenuation coefficient for the leadin (launch cord and the first event

        If Me.PrimaryTrace.Wavelength = "850" Then
            Return 3250
        ElseIf Me.PrimaryTrace.Wavelength = "1300" Then
            Return 600
        ElseIf Me.PrimaryTrace.Wavelength = "1310" Then
            Return 350
        ElseIf Me.PrimaryTrace.Wavelength = "1311" Then
            Return 350
        ElseIf Me.PrimaryTrace.Wavelength = "1471" Then
            Return 230
        ElseIf Me.PrimaryTrace.Wavelength = "1490" Then
            Return 210
        ElseIf Me.PrimaryTrace.Wavelength = "1491" Then
            Return 210
        ElseIf Me.PrimaryTrace.Wavelength = "1511" Then
            Return 210
        ElseIf Me.PrimaryTrace.Wavelength = "1531" Then
            Return 200
        ElseIf Me.PrimaryTrace.Wavelength = "1550" Then
            Return 190
        ElseIf Me.PrimaryTrace.Wavelength = "1571" Then
            Return 200
        ElseIf Me.PrimaryTrace.Wavelength = "1591" Then
            Return 200
        ElseIf Me.PrimaryTrace.Wavelength = "1611" Then
            Return 210
        ElseIf Me.PrimaryTrace.Wavelength = "1625" Then
            Return 210
        End If

    End Function

    Public Function _7000A_GetEventLoss(ByVal EventTableIndex As Integer) As Int16

        If EventTableIndex = EventList.Items.Count Then 'handle the fact that the first event (outage point) cannot have a splice loss
            Return 0
        End If

        Dim result As Double
        Dim LossSubitem As String = Me.EventList.Items(EventTableIndex).SubItems(2).Text.ToUpper

        Try
            ' Drop the two-character unit suffix. For example, "0.25DB" gives 250, and unparsable
            ' text gives 0.
            result = Convert.ToDouble(LossSubitem.Substring(0, LossSubitem.Length - 2))
        Catch ex As Exception
            Return 0
        End Try

        ' With this cap the stored value is at most 32000, which fits in Int16.
        If result > 32.0 Then
            result = 32.0
        End If

        Return Convert.ToInt16(result * 1000)

    End Function

    Public Function _7000A_GetEventReflectance(ByVal EventTableIndex As Integer) As Int32

        If EventTableIndex = EventList.Items.Count Then 'handle the fact that the first event (outage point) cannot have a splice loss
            Return 0
        End If

        Dim result As Double
        Dim LossSubitem As String = Me.EventList.Items(EventTableIndex).SubItems(5).Text.ToUpper

        ' The first character is read outside any Try, so this text must not be empty.
        If LossSubitem(0) = ">" Then

            Try
                ' A ">" prefix is dropped and the rest parsed. For example, ">-40" gives -40000,
                ' and a parse failure gives 0.
                result = Convert.ToDouble(LossSubitem.Substring(1, LossSubitem.Length - 1))
                Return Convert.ToInt32(result * 1000)
            Catch ex As Exception
                Return 0
            End Try

        ElseIf LossSubitem(0) = "-" Then

            Try
                ' Drop a two-character unit suffix. For example, "-45.2DB" gives -45200, and a
                ' parse failure gives -55000 rather than 0.
                result = Convert.ToDouble(LossSubitem.Substring(0, LossSubitem.Length - 2))
                Return Convert.ToInt32(result * 1000)
            Catch ex As Exception
                Return -55000
            End Try

        Else

            Return 0 'handle cases where the event being processed is actually a link loss, we have set the link loss values to zero

        End If

    End Function

    Public Function _7000A_GetEventCode(ByVal EventTableIndex As Integer) As Char()

        Dim TempString As String
        ' Six characters: two chosen below, followed by "9999".
        Dim result(0 To 5) As Char

        result(2) = "9"c
        result(3) = "9"c
        result(4) = "9"c
        result(5) = "9"c

        ' The index one past the event table stands for LinkList row 0 and always gets code "1L".
        If EventTableIndex = EventList.Items.Count Then 'handle the fact that the first event (outage point) cannot have a splice loss

            result(0) = "1"c
            result(1) = "L"c

        ElseIf EventList.Items(EventTableIndex).SubItems(0).Text = "L" Then

            TempString = Me.EventList.Items(EventTableIndex).SubItems(5).Text.ToUpper

            If Char.ToUpper(TempString(0)) = ">" Then 'clean fiber splice or clean area - even though the splice has a loss, the event added to the ZedGraphControl will be from the link
                result(0) = "4"c
                result(1) = "A"c
            ElseIf TempString(0) = "-" Then 'clean fiber splice or clean area - even though the splice has a loss, the event added to the ZedGraphControl will be from the link
                result(0) = "4"c
                result(1) = "A"c
            Else
                result(0) = "6"c
                result(1) = "A"c
            End If

        ElseIf EventList.Items(EventTableIndex).SubItems(0).Text = "R" Then

            TempString = Me.EventList.Items(EventTableIndex).SubItems(5).Text.ToUpper

            If Char.ToUpper(TempString(0)) = ">" Then
                result(0) = "7"c
                result(1) = "A"c
            ElseIf TempString(0) = "-" Then
                result(0) = "8"c
                result(1) = "A"c
            Else
                result(0) = "9"c
                result(1) = "A"c
            End If

        Else

            ' Other rows are classified by the reflectance text itself: "END", "GHOST", "SPLICE",
            ' then a ">" prefix, and anything else gets "1F".
            TempString = Me.EventList.Items(EventTableIndex).SubItems(5).Text.ToUpper
            If TempString.ToUpper = "END" Then
                result(0) = "1"c
                result(1) = "A"c
            ElseIf TempString.ToUpper = "GHOST" Then
                result(0) = "3"c
                result(1) = "F"c
            ElseIf TempString.ToUpper = "SPLICE" Then
                result(0) = "0"c
                result(1) = "F"c
            ElseIf Char.ToUpper(TempString(0)) = ">" Then
                result(0) = "2"c
                result(1) = "F"c
            Else
                result(0) = "1"c
                result(1) = "F"c
            End If

        End If

        Return result

    End Function

    Public Function _7000A_GetEventPassFail(ByVal EventTableIndex As Integer) As Char

        Dim TempString As String
        If EventTableIndex = EventList.Items.Count Then 'handle the fact that the first event (outage point) cannot have a splice loss
            TempString = Me.LinkList.Items(0).SubItems(1).Text.ToUpper
        Else
            TempString = Me.EventList.Items(EventTableIndex).SubItems(6).Text.ToUpper
        End If

        ' Only the exact text PASS, in any case, gives "P". Empty or other text gives "F".
        If TempString = "PASS" Then
            Return "P"c
        Else
            Return "F"c
        End If

    End Function

    Public Function _7000A_GetEventTwoPointLoss(ByVal EventTableIndex As Integer) As Int16

        Dim result As Double
        Dim LossSubitem As String

        If EventTableIndex = EventList.Items.Count Then 'handle the fact that the first event (outage point) cannot have a splice loss
            LossSubitem = Me.LinkList.Items(0).SubItems(4).Text.ToUpper
        Else
            LossSubitem = Me.EventList.Items(EventTableIndex).SubItems(3).Text.ToUpper
        End If

        Try
            result = Convert.ToDouble(LossSubitem.Substring(0, LossSubitem.Length - 2))
        Catch ex As Exception
            Return 0
        End Try

        ' 32.767 * 1000 is exactly Int16.MaxValue.
        If result > 32.767 Then
            result = 32.767
        End If

        Return Convert.ToInt16(result * 1000)

    End Function

    Public Function _7000A_GetEventdBPerKm(ByVal EventTableIndex As Integer) As Int16

        Dim result As Double
        Dim LinkString As String

        If EventTableIndex = EventList.Items.Count Then
            LinkString = Me.LinkList.Items(0).SubItems(5).Text.ToUpper
        Else
            LinkString = Me.EventList.Items(EventTableIndex).SubItems(4).Text.ToUpper
        End If

        Try
            result = Convert.ToDouble(LinkString.Substring(0, LinkString.Length - 2))
            ' Capped at 32.0 so the scaled value stays within Int16. Text that does not parse
            ' returns 0.
            If result > 32.0 Then result = 32.0
            Return Convert.ToInt16(result * 1000)
        Catch ex As Exception
            'dBPerKm is not always relevant, e.g. in the case of links with shorter than 500m of fiber, the OTDR is not able to calculate attenuation coefficients accurately.
            Return 0
        End Try

    End Function

    Public Function _7000A_GetEventDataPointIndex(ByVal EventTableIndex As Integer) As UInt32

        Dim TempValue As String
        If EventTableIndex = EventList.Items.Count Then
            TempValue = Me.LinkList.Items(0).SubItems(2).Text.ToUpper
        Else
            ' A row's point is in EventIndex: its distance, rounded to three decimals, can lie a
            ' hair past that point.
            Return CUInt(EventIndex(EventTableIndex))
        End If

        ' The suffixes with a space are tested first so the space is removed along with the unit.
        If TempValue.EndsWith(" KM") Or TempValue.EndsWith(" KF") Or TempValue.EndsWith(" MI") Or TempValue.EndsWith(" FT") Then
            TempValue = TempValue.Substring(0, TempValue.Length - 3)
        ElseIf TempValue.EndsWith("KM") Or TempValue.EndsWith("KF") Or TempValue.EndsWith("MI") Or TempValue.EndsWith("FT") Then
            TempValue = TempValue.Substring(0, TempValue.Length - 2)
        End If

        ' The distance stays in the units shown in the table with no conversion, and the current
        ' culture decides the decimal separator.
        Dim FaultLocation As Double = Convert.ToDouble(TempValue)
        ' The curve is looked up by its label, which must equal the trace file path.
        Dim curve As CurveItem = Me.OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        Dim NPts As Integer = curve.NPts

        ' If no point reaches the location, the loop ends and the function returns 0.
        For i As Integer = 0 To NPts - 1
            'return the index of the first trace point at or beyond the event location
            If curve.Points(i).X >= FaultLocation Then Return CUInt(i)
        Next

    End Function

    Public Function _7000A_GetEventDistanceInKmX1000(ByVal EventTableIndex As Integer) As Int32

        Dim TempValue As String
        If EventTableIndex = EventList.Items.Count Then
            TempValue = Me.LinkList.Items(0).SubItems(2).Text.ToUpper
        Else
            TempValue = Me.EventList.Items(EventTableIndex).SubItems(1).Text.ToUpper
        End If

        If TempValue.EndsWith(" KM") Or TempValue.EndsWith(" KF") Or TempValue.EndsWith(" MI") Or TempValue.EndsWith(" FT") Then
            TempValue = TempValue.Substring(0, TempValue.Length - 3)
        ElseIf TempValue.EndsWith("KM") Or TempValue.EndsWith("KF") Or TempValue.EndsWith("MI") Or TempValue.EndsWith("FT") Then
            TempValue = TempValue.Substring(0, TempValue.Length - 2)
        End If

        Dim LinkLength As Double = Convert.ToDouble(TempValue)
        ' Convert to km based on the units setting, not the stripped suffix. Any other setting is
        ' taken as km. For example, 2.5 Kf is 0.762 km, giving 762.
        If My.Settings.Units = "Kf" Then
            LinkLength *= 0.3048
        ElseIf My.Settings.Units = "Ft" Then
            LinkLength *= 0.0003048
        ElseIf My.Settings.Units = "Mi" Then
            LinkLength *= 1.60934
        End If

        Return Convert.ToInt32(LinkLength * 1000)

    End Function

    Public Sub SaveEventTable_Telcordia(ByRef f As frmTelcordiaHeader.TelcordiaFile)

        Dim ReflectanceString As String
        Dim TR As Double
        ' Nothing is written unless the trace has a node name that names an existing file.
        If Me.PrimaryTrace Is Nothing Then Exit Sub
        If Me.PrimaryTrace.Node Is Nothing Then Exit Sub
        If Me.PrimaryTrace.Node.Name Is Nothing Then Exit Sub
        If Not IO.File.Exists(Me.PrimaryTrace.Node.Name) Then Exit Sub

        ' One key event per event-table row plus one for LinkList row 0 when it exists. An index equal to
        ' EventList.Items.Count reads LinkList row 0 in the _7000A_ getters. Convert.ToInt16
        ' throws above 32767 rows.
        f.KeyEventsBlock.NumberOfEvents = Convert.ToInt16(Me.EventList.Items.Count + Math.Min(Me.LinkList.Items.Count, 1))
        Array.Resize(f.KeyEventsBlock.Events, f.KeyEventsBlock.NumberOfEvents)
        Array.Clear(f.KeyEventsBlock.Events, 0, f.KeyEventsBlock.Events.Length)
        Array.Resize(f.KeyEventsBlock.Events, f.KeyEventsBlock.NumberOfEvents)

        If f.KeyEventsBlock.Data Is Nothing Then
            f.KeyEventsBlock.Data = {&HA}
        End If

        Try
            ReflectanceString = Me.LinkList.Items(0).SubItems(3).Text
            ' The first four characters of the link reflectance text are skipped, and any parse
            ' failure gives 0. For example, 32.5 after that prefix is stored as OpticalReturnLoss
            ' 32500.
            TR = Convert.ToDouble(ReflectanceString.Substring(4, ReflectanceString.Length - 4))
        Catch ex As Exception
            TR = 0.0
        End Try

        For i As Integer = 0 To f.KeyEventsBlock.NumberOfEvents - 1

            f.KeyEventsBlock.Events(i) = New frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent
            f.KeyEventsBlock.Events(i).EventNumber = Convert.ToInt16(i + 1)
            ' A new event gets the lead-in attenuation coefficient of the wavelength, a "LS" loss
            ' technique and zeroed marker locations.
            f.KeyEventsBlock.Events(i).EventPropagationTime = _7000A_GetEventPropagationTime(i)
            f.KeyEventsBlock.Events(i).AttenuationCoefficientLeadInFiber = _7000A_GetEventAttenuationCoefficient()
            f.KeyEventsBlock.Events(i).EventLoss = _7000A_GetEventLoss(i)
            f.KeyEventsBlock.Events(i).EventReflectance = _7000A_GetEventReflectance(i)
            f.KeyEventsBlock.Events(i).EventCode = _7000A_GetEventCode(i)
            f.KeyEventsBlock.Events(i).LossMeasurementTechnique(0) = "L"c
            f.KeyEventsBlock.Events(i).LossMeasurementTechnique(1) = "S"c
            f.KeyEventsBlock.Events(i).MarkerLocations(0) = 0
            f.KeyEventsBlock.Events(i).MarkerLocations(1) = 0
            f.KeyEventsBlock.Events(i).MarkerLocations(2) = 0
            f.KeyEventsBlock.Events(i).MarkerLocations(3) = 0
            f.KeyEventsBlock.Events(i).MarkerLocations(4) = 0
            f.KeyEventsBlock.Events(i).PassFail = _7000A_GetEventPassFail(i)
            f.KeyEventsBlock.Events(i).TwoPointLoss = _7000A_GetEventTwoPointLoss(i)
            f.KeyEventsBlock.Events(i).dBPerKm = _7000A_GetEventdBPerKm(i)
            f.KeyEventsBlock.Events(i).DataPointIndex = _7000A_GetEventDataPointIndex(i)
            f.KeyEventsBlock.Events(i).DistanceInKmX1000 = _7000A_GetEventDistanceInKmX1000(i)

            ' A row read from the file keeps what its text does not hold: times, markers,
            ' technique, reflectance, the code (unless made a launch or receive), and a loss or
            ' pass mark shown as N/A.
            Dim Read As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent = Nothing
            If i < Me.EventList.Items.Count Then Read = Me.EventList.Items(i).Tag
            If Read IsNot Nothing Then
                With f.KeyEventsBlock.Events(i)
                    .EventPropagationTime = Read.EventPropagationTime
                    .AttenuationCoefficientLeadInFiber = Read.AttenuationCoefficientLeadInFiber
                    .EventReflectance = Read.EventReflectance
                    .LossMeasurementTechnique = Read.LossMeasurementTechnique
                    .MarkerLocations = Read.MarkerLocations
                    If Not "LR".Contains(Me.EventList.Items(i).Text) Then .EventCode = Read.EventCode
                    If Me.EventList.Items(i).SubItems(2).Text = "N/A" Then .EventLoss = Read.EventLoss
                    If Me.EventList.Items(i).SubItems(6).Text = "N/A" Then .PassFail = Read.PassFail
                End With
            End If

        Next

        ' Link loss and its marker positions are always written as 0.
        f.KeyEventsBlock.LinkLoss = 0
        f.KeyEventsBlock.LinkLossMarkerPositions(0) = 0
        f.KeyEventsBlock.LinkLossMarkerPositions(1) = 0
        ' Convert.ToUInt16 throws unless TR * 1000 rounds into 0 to 65535.
        f.KeyEventsBlock.OpticalReturnLoss = Convert.ToUInt16(TR * 1000)
        f.KeyEventsBlock.OpticalReturnLossMarkerPositions(0) = 0
        f.KeyEventsBlock.OpticalReturnLossMarkerPositions(1) = 0

    End Sub

    Public Sub SaveEventTable()

        Dim FileString As String = ""
        Dim FileBytes() As Byte
        Dim ScopeIndex As Int32 = 1
        Dim ScopeString As String

        Dim oReader As System.IO.StreamReader
        Dim oWriter As System.IO.StreamWriter
        Dim scopeReader As System.IO.BinaryReader
        Dim scopeWriter As System.IO.BinaryWriter
        Dim mscommon As String
        Dim fileExtension As String

        Dim ex As Exception

        ReDim FileBytes(0 To 195414)

        fileExtension = System.IO.Path.GetExtension(PrimaryTrace.Node.Name).ToUpper

        ' .SOR files are left untouched by this text rewrite.
        If fileExtension = ".SOR" Then
            Exit Sub
        End If

        'read the file back in and parse for scope string and the binary data
        Try
            oReader = New StreamReader(PrimaryTrace.Node.Name)
            FileString = oReader.ReadToEnd()
            oReader.Close()
        Catch ex
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        'read the event labels into a new defined parameter list
        '=======================================================
        ScopeString = MyGetParam(FileString, "[scope]", "[/scope]")
        If ScopeString.Length > 0 Then
            ScopeIndex = FileString.IndexOf("[scope]")
            ' The 9 skips the 7 characters of "[scope]" plus a two-character line break, so
            ' reading starts on the line after the tag. The byte position of the tag is the UTF-8
            ' byte length of the text before it.
            ScopeIndex += 9
            scopeReader = New BinaryReader(File.Open(PrimaryTrace.Node.Name, FileMode.Open, FileAccess.Read))
            scopeReader.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(FileString.Substring(0, ScopeIndex - 9)) + 9
            ' ReadBytes returns fewer than 195414 bytes when the file ends sooner, and only the
            ' bytes actually read are written back.
            FileBytes = scopeReader.ReadBytes(195414)
            scopeReader.Close()
            ' Cut the text at the start of "[scope]" so the rewrite below keeps only the text
            ' part. The tag and its binary bytes are appended again after the text is saved.
            FileString = FileString.Substring(0, ScopeIndex - 9)
        End If

        mscommon = ""

        For Each EventTableEntry As EventTableEntry In PrimaryTrace.EventTable

            With EventTableEntry

                ' Where the decimal separator is a comma, fields are joined with "|" so decimal
                ' commas in the labels do not split a field.
                If Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    mscommon &= EventTableEntry.Index.ToString & "|"
                    mscommon &= .Label_Distance & "|"
                    mscommon &= .Label_Splice & "|"
                    mscommon &= .Label_DbPerKm & "|"
                    mscommon &= .Label_TwoPoint & "|"
                    mscommon &= .Label_Type & vbCrLf
                Else
                    mscommon &= EventTableEntry.Index.ToString & ","
                    mscommon &= .Label_Distance & ","
                    mscommon &= .Label_Splice & ","
                    mscommon &= .Label_DbPerKm & ","
                    mscommon &= .Label_TwoPoint & ","
                    mscommon &= .Label_Type & vbCrLf
                End If

            End With

        Next
        ' Only the last character of the final vbCrLf is dropped, so the closing CR stays in the
        ' saved table.
        If mscommon.Length > 0 Then mscommon = mscommon.Substring(0, mscommon.Length - 1)
        FileString = MySetParam(FileString, "[EventTable]", mscommon, "[/EventTable]")

        Try
            oWriter = New StreamWriter(PrimaryTrace.Node.Name, False)
            oWriter.Write(FileString)
            oWriter.Close()
            PrimaryTrace.FileString = FileString
        Catch ex
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        'and save the locations....
        '==========================
        If (ScopeString.Length > 0) Then ' THIS CODE WRITES THE THERMAL INFO to the end of the file if it existed
            ' Order matters: the text was just rewritten with overwrite, so the opening tag, the
            ' raw bytes, a line break and the closing tag must be appended in this order.
            Dim tagWriter As New StreamWriter(PrimaryTrace.Node.Name, True) With {.NewLine = vbCrLf}
            tagWriter.BaseStream.Position = tagWriter.BaseStream.Length
            tagWriter.WriteLine("[scope]")
            tagWriter.Close()
            scopeWriter = New BinaryWriter(File.Open(PrimaryTrace.Node.Name, FileMode.Append))
            scopeWriter.Write(FileBytes)
            scopeWriter.Close()
            tagWriter = New StreamWriter(PrimaryTrace.Node.Name, True) With {.NewLine = vbCrLf}
            tagWriter.Write(vbCrLf)
            tagWriter.WriteLine("[/scope]")
            tagWriter.Close()

        End If

    End Sub

End Class
