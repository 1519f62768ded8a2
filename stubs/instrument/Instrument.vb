' Stand-in for a fibre-optic test instrument (not the real device).
' Instrument: what the pretend instrument does with the bytes PriteNor sends it and with the
' commands typed on stdin (or given with --after-connect).

Imports System.Collections.Concurrent
Imports System.Threading

Public Class Instrument
    Private ReadOnly opt As Options
    Private ReadOnly held As HeldFiles
    Private ReadOnly link As HostLink
    Private ReadOnly jobs As New BlockingCollection(Of String)
    ''' <summary>True while no host session is going: the instrument announces itself.</summary>
    Private idle As Boolean = True
    Private afterConnectQueued As Boolean
    Private ReadOnly uploads As Uploads
    Private ReadOnly screen As Screen

    Public Sub New(options As Options, files As HeldFiles, hostLink As HostLink)
        opt = options : held = files : link = hostLink
        uploads = New Uploads(options, hostLink)
        screen = New Screen(options.Model, options.ModelName, hostLink)
    End Sub

    Public Sub Run()
        link.Received = AddressOf OnHostBytes
        link.Start()
        StartThread(AddressOf HelloLoop, "hello")
        StartThread(AddressOf JobLoop, "jobs")
        Log.Line("commands: " & CommandList & "; several per line with ';'")
        While True
            Dim line = Console.ReadLine()
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite) ' stdin closed: keep answering
            For Each cmd In line.Split(";"c)
                cmd = cmd.Trim()
                If cmd = "" Then Continue For
                If cmd.Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Return
                jobs.Add(cmd)
            Next
        End While
    End Sub

    Private Shared Sub StartThread(body As ThreadStart, name As String)
        Dim t As New Thread(body) With {.IsBackground = True, .Name = name}
        t.Start()
    End Sub

    ' ------------------------------------------------------------------ announcing
    ''' <summary>"TTI"+rate byte every 200 ms while idle (ConnectionManager, frmMain.ConnectionManager.vb,
    ''' only reads while it scans ports). Stops when the host asks for the model (0xCB).</summary>
    Private Sub HelloLoop()
        Dim wasIdle = False
        While True
            Dim announce = idle AndAlso opt.Announces
            If announce AndAlso link.HostBacklog() < 16 Then
                If Not wasIdle Then Log.Line("idle: sending TTI+" & opt.Rate.ToString("X2") & " every 200 ms")
                link.SendQuiet(Packets.Hello(opt.Rate))
            End If
            wasIdle = announce
            Thread.Sleep(200)
        End While
    End Sub

    ' ------------------------------------------------------------------ host bytes
    Private Sub OnHostBytes(chunk As Byte())
        Log.Line("<- " & Log.Hex(chunk, 48))
        If opt.Mute Then Return
        For Each b In chunk
            OnHostByte(b)
        Next
    End Sub

    Private Sub OnHostByte(b As Byte)
        If opt.IsLts1500 Then
            ' The LTS-1500 only knows its dump command (DownloadLTS1500Files, frmMain.ConnectionTestAndLts1500.vb).
            If b = &H12 Then jobs.Add("LTS1500")
            Return
        End If
        If screen.Takes(b) Then Return          ' keys, touches, frame requests of a VI window (Screen.vb)
        If uploads.Take(b) Then Return          ' firmware, help, resource files, TLS script (Uploads.vb)
        Select Case b
            Case &H4
                ' The host's probe when a new port is silent (ConnectionManager); also sent
                ' when a VI window closes. Answer with one announcement and go back to idle.
                link.Send(Packets.Hello(opt.Rate), "announce (answer to 04)")
                idle = True
            Case &HCB
                idle = False
                link.Send(Packets.ModelAnswer(opt.Model, opt.Version),
                          "model answer: model " & opt.Model.ToString("X2") & " (" & opt.ModelName & "), version " & opt.Version)
                If opt.AfterConnect <> "" AndAlso Not afterConnectQueued Then
                    afterConnectQueued = True
                    jobs.Add("WAIT 1500")
                    For Each cmd In opt.AfterConnect.Split(";"c)
                        If cmd.Trim() <> "" Then jobs.Add(cmd.Trim())
                    Next
                End If
            Case &H3C
                jobs.Add("DUMP")                       ' frmDebug.Button_DumpDataflash_Click
            Case &H10
                If opt.Model = 4 Then jobs.Add("SCOPE") ' after the video scope prompt (frmMain.ConnectionTestAndLts1500.vb)
            Case &H3
                ' A VI window starts its session; the session's bytes (C8 frame request, F4-FE keys,
                ' 12 touch, 3B speed ...) go to Screen.Takes, which answers with run-length frames.
                idle = False : screen.Connect()
        End Select
    End Sub

    ' ------------------------------------------------------------------ downloads
    Public Const CommandList As String = "START, LTS, 7000A_LTS, 5000A_LTS, SCP, 7000A_SCP, 5100A_SCP, SCOPE, OSA (= TTI 8100 OSA), " &
        "7000A_SOR, 7000A_PJT [name], DUMP, BADFRAME, WAIT ms, IDLE (announce again, as after a replugged cable), QUIT"

    Private Sub JobLoop()
        For Each cmd In jobs.GetConsumingEnumerable()
            Try
                RunCommand(cmd)
            Catch ex As Exception
                Log.Line("error in " & cmd & ": " & ex.Message)
            End Try
        Next
    End Sub

    Private Sub RunCommand(line As String)
        Dim parts = line.Split({" "c}, 2)
        Dim cmd = parts(0).ToUpperInvariant()
        Dim arg = If(parts.Length > 1, parts(1).Trim(), "")
        If line.Equals(Packets.OsaMarker, StringComparison.OrdinalIgnoreCase) Then cmd = "OSA"
        Select Case cmd
            Case "WAIT"
                Thread.Sleep(Integer.Parse(arg))
                Return
            Case "IDLE"
                idle = True
                Return
            Case "BADFRAME"
                screen.SpoilNextFrame()
                Return
            Case "LTS1500"
                If Not HasLts() Then Return
                link.Send(Packets.Lts1500Ack(), "LTS-1500 answer line ""f""")
                link.SendPaced(Packets.Lts1500Readings(held.LtsReadings), 19200, "LTS-1500 readings, 2000 x 3")
                Return
        End Select

        Dim packet As Byte() = Nothing
        Dim what = cmd
        Select Case cmd
            Case "START"
                If Need(held.Traces.Count > 0, "--trace") Then packet = Packets.StartTraces(held.Traces) : what = "START, " & held.Traces.Count & " trace record(s)"
            Case "LTS"
                If HasLts() Then packet = Packets.LtsTable(held.LtsReadings) : what = "LTS table, " & held.LtsReadings.Count & " reading(s)"
            Case "7000A_LTS", "5000A_LTS"
                If Need(held.LtsBytes IsNot Nothing, "--lts") Then packet = Packets.Named(cmd, held.LtsName, held.LtsBytes) : what = cmd & " " & held.LtsName
            Case "SCP"
                If Need(held.Bmps.Count > 0, "--bmp") Then packet = Packets.Scp(held.Bmps) : what = "SCP, " & held.Bmps.Count & " image(s)"
            Case "7000A_SCP", "5100A_SCP"
                If Need(held.Bmps.Count > 0, "--bmp") Then packet = Packets.Named(cmd, held.BmpNames(0), Packets.Rgb240x200(held.Bmps(0))) : what = cmd & " " & held.BmpNames(0)
            Case "SCOPE"
                If Need(held.Bmps.Count > 0, "--bmp") Then packet = Packets.Scope(held.Bmps, held.BmpNames) : what = "SCOPE, " & held.Bmps.Count & " image(s) in 100 packets"
            Case "OSA"
                If Need(held.Osa IsNot Nothing, "--osa") Then packet = held.Osa : what = Packets.OsaMarker & " record"
            Case "7000A_SOR"
                If Need(held.Sor IsNot Nothing, "--sor") Then packet = Packets.Sor7000A(held.SorName, held.Sor) : what = "7000A_SOR " & held.SorName
            Case "7000A_PJT"
                Dim name = If(arg <> "", arg, "PROJECT")
                packet = Packets.Project7000A(name) : what = "7000A_PJT " & name
            Case "DUMP"
                Dim image = held.DumpImage()
                packet = Packets.DataflashDump(image) : what = "dataflash dump, " & image.Length & " bytes"
            Case Else
                Log.Line("unknown command '" & line & "'; commands: " & CommandList)
        End Select
        If packet Is Nothing Then Return
        idle = False
        link.Send(packet, what)
        ' FindCommands picks downloads by marker kind, not by position, so two packets must never
        ' sit in its buffer together: give the program time to take this one first.
        Thread.Sleep(1000)
    End Sub

    Private Function HasLts() As Boolean
        Return Need(held.LtsReadings.Count > 0, "--lts with readings")
    End Function

    Private Shared Function Need(ok As Boolean, what As String) As Boolean
        If Not ok Then Log.Line("cannot: the stand-in holds no file for that (" & what & ")")
        Return ok
    End Function
End Class
