' Stand-in for a fibre-optic test instrument (not the real device).
' Uploads: what the instrument receives from the program: the firmware (0x05, _7000A_FirmwareUpgradeUI),
' the help file (0x06, _7000A_HelpUploadUi), the resource files (0x07, UploadResourcesUI) on the
' models the Help menu offers them for, and the TLS script commands (TLS_ParseLine, frmMain.TlsParseAndLtsToolBar.vb)
' on a TLS. Each upload is a session on its own thread that takes every host byte until it ends;
' what arrives is checked, reported and kept in --upload-dir.

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Partial Public Class Options
    Public UploadDir As String = Path.Combine(Path.GetTempPath(), "instrument-uploads")
End Class

Public Class Uploads
    Private ReadOnly opt As Options
    Private ReadOnly link As HostLink
    Private ReadOnly bytes As New BlockingCollection(Of Byte)
    Private active As Boolean
    Private count As Integer

    ''' <summary>Models whose Help menu lists the firmware and resource uploads (frmMain.OsaPrintAndTlsCommands.vb,
    ''' frmMain.TlsParseAndLtsToolBar.vb): OVR Bobcat II (OTDR), FIS OSR-80, OVR Bobcat II, FTE-5100-A, OV4.</summary>
    Private Shared ReadOnly UploadModels As Byte() = {&HC, &HD, &HE, &H14, &H19}

    ''' <summary>TLS opcodes (TLS_ParseLine) and the parameter bytes that follow each.</summary>
    Private Shared ReadOnly TlsCommands As New Dictionary(Of Byte, KeyValuePair(Of String, Integer)) From {
        {&H64, New KeyValuePair(Of String, Integer)("SetBeginning channel", 1)}, {&H65, New KeyValuePair(Of String, Integer)("SetBeginning wavelength", 4)},
        {&H67, New KeyValuePair(Of String, Integer)("SetEnding channel", 1)}, {&H6A, New KeyValuePair(Of String, Integer)("SetCurrent channel", 1)},
        {&H6D, New KeyValuePair(Of String, Integer)("SetPower", 2)}, {&H6E, New KeyValuePair(Of String, Integer)("SetDwell", 2)},
        {&H6F, New KeyValuePair(Of String, Integer)("NextChannel", 0)}, {&H70, New KeyValuePair(Of String, Integer)("PreviousChannel", 0)},
        {&H71, New KeyValuePair(Of String, Integer)("EnableLaser", 0)}, {&H72, New KeyValuePair(Of String, Integer)("DisableLaser", 0)},
        {&H73, New KeyValuePair(Of String, Integer)("StartAutoScan", 0)}}

    Public Sub New(options As Options, hostLink As HostLink)
        opt = options : link = hostLink
    End Sub

    ''' <summary>Takes a host byte when an upload is going or starts one; False leaves the byte
    ''' to the instrument. A session clears active itself before its last answer, so that the
    ''' host's next command starts a new one.</summary>
    Public Function Take(b As Byte) As Boolean
        If active Then bytes.Add(b) : Return True
        Dim session As ThreadStart = Nothing
        If opt.Model = &H2 AndAlso TlsCommands.ContainsKey(b) Then
            session = Sub() TlsCommand(b)
        ElseIf Array.IndexOf(UploadModels, opt.Model) >= 0 Then
            Select Case b
                Case &H5 : session = AddressOf Firmware
                Case &H6 : session = AddressOf HelpFile
                Case &H7 : session = AddressOf ResourceFiles
            End Select
        End If
        If session Is Nothing Then Return False
        active = True
        Dim t As New Thread(Sub()
                                Try
                                    session()
                                Catch ex As TimeoutException
                                    Log.Line("upload broken off: " & ex.Message)
                                    active = False
                                End Try
                            End Sub) With {.IsBackground = True, .Name = "upload"}
        t.Start()
        Return True
    End Function

    ' ------------------------------------------------------------------ reading
    Private Function NextByte() As Byte
        Dim b As Byte
        If Not bytes.TryTake(b, 10000) Then Throw New TimeoutException("nothing from the host for 10 s")
        Return b
    End Function

    Private Function Read(n As Integer) As Byte()
        Dim data(n - 1) As Byte
        For i = 0 To n - 1
            data(i) = NextByte()
        Next
        Return data
    End Function

    Private Function ReadU32() As Long
        Dim v As Long = 0
        For Each b In Read(4)
            v = (v << 8) Or b
        Next
        Return v
    End Function

    Private Shared Function Sum(data As Byte()) As Long
        Dim s As Long = 0
        For Each b In data
            s += b
        Next
        Return s
    End Function

    ''' <summary>Writes what was received into --upload-dir and says where.</summary>
    Private Sub Keep(name As String, data As Byte(), what As String)
        Directory.CreateDirectory(opt.UploadDir)
        count += 1
        Dim file = Path.Combine(opt.UploadDir, count.ToString("000") & "_" & name)
        IO.File.WriteAllBytes(file, data)
        Log.Line("kept " & what & ", " & data.Length & " bytes, as " & file)
    End Sub

    Private Sub Finish(reply As Byte, what As String)
        active = False
        link.Send({reply}, what)
    End Sub

    ' ------------------------------------------------------------------ TLS script
    ''' <summary>Opcode, 'K', the parameter bytes (big-endian), 'D'.</summary>
    Private Sub TlsCommand(opcode As Byte)
        Dim command = TlsCommands(opcode)
        link.Send(New Byte() {&H4B}, "K for " & command.Key)
        Dim value As Long = 0
        For Each b In Read(command.Value)
            value = (value << 8) Or b
        Next
        Log.Line("TLS command " & command.Key & If(command.Value > 0, " " & value, ""))
        Finish(&H44, "D")
    End Sub

    ' ------------------------------------------------------------------ firmware
    ''' <summary>The method Button1_Click (_7000A_FirmwareUpgradeUI) picks for this model and version.</summary>
    Public Function FirmwareMethod() As Integer
        Select Case opt.Model
            Case &HD : Return If(opt.Version < 17060, 1, If(opt.Version < 27060, 2, 3))
            Case &H14 : Return 2
            Case &HC : Return If(opt.Version < 27061, 1, 2)
            Case Else : Return 3
        End Select
    End Function

    Private Sub Firmware()
        Dim method = FirmwareMethod()
        Log.Line("firmware upgrade, method " & method)
        If method = 1 Then FirmwareByBlocks() : Return
        ' Methods 2 and 3: byte sum u32, length u32, the image; the program reads no answer.
        Dim checksum = ReadU32()
        Dim length = ReadU32()
        Dim image = Read(CInt(length))
        active = False
        Log.Line("firmware checksum " & If(Sum(image) = checksum, "correct", "WRONG: sent " & checksum & ", image sums to " & Sum(image)) &
                 If(length = 262144, "", "; length " & length & " is not 262144"))
        Keep("firmware.bin", image, "firmware (method " & method & ")")
    End Sub

    ''' <summary>Method 1 (Upgrade1): 'K' to 05; then per block (248 of 1056 bytes, one of 256) the
    ''' 16-bit sum, echoed, which the host confirms with 'K' (else 'X' and the sum again); then the
    ''' block, answered 'K' when it sums to the confirmed value, else 'X' and the block again.</summary>
    Private Sub FirmwareByBlocks()
        link.Send(New Byte() {&H4B}, "K to the firmware command")
        Dim image As New MemoryStream()
        For block = 0 To 248
            Dim size = If(block = 248, 256, 1056)
            Dim checksum As Integer
            Do
                Dim ck = Read(2)
                checksum = CInt(ck(0)) << 8 Or ck(1)
                link.Send(ck, "checksum echo, block " & block)
            Loop Until NextByte() = &H4B
            Do
                Dim data = Read(size)
                If (Sum(data) And &HFFFF) = checksum Then
                    image.Write(data, 0, size)
                    If block = 248 Then Finish(&H4B, "K, last block") Else link.Send(New Byte() {&H4B}, "K, block " & block)
                    Exit Do
                End If
                Log.Line("block " & block & " does not sum to " & checksum)
                link.Send(New Byte() {&H58}, "X, block " & block & " again")
            Loop
        Next
        Log.Line("firmware checksums correct in all 249 blocks")
        Keep("firmware.bin", image.ToArray(), "firmware (method 1)")
    End Sub

    ' ------------------------------------------------------------------ help file
    ''' <summary>Length u32, then the .hlp; no answer.</summary>
    Private Sub HelpFile()
        Dim length = ReadU32()
        Dim data = Read(CInt(length))
        active = False
        Keep("help.hlp", data, "help file")
    End Sub

    ' ------------------------------------------------------------------ resource files
    ''' <summary>07; per file "TTI", command twice, size u32, the data, answered 'K'; "TTI" 07 07 ends.</summary>
    Private Sub ResourceFiles()
        Dim files = 0
        Do
            Dim head = Read(5)
            If System.Text.Encoding.ASCII.GetString(head, 0, 3) <> "TTI" OrElse head(3) <> head(4) Then
                active = False
                Log.Line("resource upload: expected ""TTI"" and the command twice, got " & Log.Hex(head))
                Return
            End If
            If head(3) = 7 Then Exit Do
            Dim size = ReadU32()
            Dim data = Read(CInt(size))
            files += 1
            Keep("resource_command" & head(3) & ".bin", data, "resource file " & files & " (command " & head(3) & ")")
            link.Send(New Byte() {&H4B}, "K")
        Loop
        active = False
        Log.Line("resource upload ended: " & files & " file(s)")
    End Sub
End Class
