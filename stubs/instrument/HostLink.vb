' Stand-in for a fibre-optic test instrument (not the real device).
' HostLink: the instrument's end of the serial line. run.sh makes a socat pty pair whose one end
' is linked as /dev/ttyUSB<n> for PriteNor and whose other end (e.g. /tmp/instrument<n>) is opened
' here. A pty passes bytes at once whatever baud rate the host sets, so rates only matter where the
' stand-in paces its own output (see SendPaced).

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class HostLink
    Private ReadOnly inStream As FileStream
    Private ReadOnly outStream As FileStream
    Private ReadOnly writeLock As New Object()
    Private hostFd As Integer = -1

    <DllImport("libc", EntryPoint:="open", SetLastError:=True)>
    Private Shared Function SysOpen(path As String, flags As Integer) As Integer
    End Function

    <DllImport("libc", EntryPoint:="ioctl", SetLastError:=True)>
    Private Shared Function SysIoctl(fd As Integer, request As UInteger, ByRef count As Integer) As Integer
    End Function

    Private Const O_NOCTTY As Integer = &H100, O_NONBLOCK As Integer = &H800, FIONREAD As UInteger = &H541B

    ''' <summary>Called on the reader thread with every chunk the host sent.</summary>
    Public Received As Action(Of Byte())

    Public Sub New(path As String)
        ' Two streams on the same pty: one thread blocks in Read while others write.
        inStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        outStream = New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
    End Sub

    ''' <summary>Watches the host's end (/dev/ttyUSB<n>) without reading it. A pty keeps what
    ''' is written while no program has the port open, unlike a USB serial adapter; the
    ''' announcements use HostBacklog so that such a backlog stays a few bytes long.</summary>
    Public Sub WatchHostEnd(path As String)
        hostFd = SysOpen(path, O_NOCTTY Or O_NONBLOCK)
        If hostFd < 0 Then Log.Line("note: cannot watch " & path & "; announcements pile up while the port is closed")
    End Sub

    ''' <summary>Bytes waiting unread at the host's end, or 0 when not watched.</summary>
    Public Function HostBacklog() As Integer
        Dim n As Integer
        If hostFd < 0 OrElse SysIoctl(hostFd, FIONREAD, n) <> 0 Then Return 0
        Return n
    End Function

    Public Sub Start()
        Dim t As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "host reader"}
        t.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buf(65535) As Byte
        While True
            Dim n As Integer
            Try
                n = inStream.Read(buf, 0, buf.Length)
            Catch ex As IOException
                n = 0
            End Try
            If n <= 0 Then
                Thread.Sleep(50)
                Continue While
            End If
            Dim chunk(n - 1) As Byte
            Array.Copy(buf, chunk, n)
            Received?.Invoke(chunk)
        End While
    End Sub

    ''' <summary>Sends bytes in one write, so a header never arrives split (the program reads
    ''' headers with blocking reads or right after finding the marker).</summary>
    Public Sub Send(data As Byte(), what As String)
        SyncLock writeLock
            outStream.Write(data, 0, data.Length)
            outStream.Flush()
        End SyncLock
        Log.Sent(what, data)
    End Sub

    ''' <summary>Sends without logging (the idle announcements).</summary>
    Public Sub SendQuiet(data As Byte())
        SyncLock writeLock
            outStream.Write(data, 0, data.Length)
            outStream.Flush()
        End SyncLock
    End Sub

    ''' <summary>Sends pieces one after another no faster than a real line at the given baud
    ''' rate (8N1: 10 bits a byte). Used where the program reads with short timeouts.</summary>
    Public Sub SendPaced(pieces As IList(Of Byte()), baud As Integer, what As String)
        Dim bytesPerSecond = baud / 10.0
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim total As Long = 0
        SyncLock writeLock
            For Each piece In pieces
                outStream.Write(piece, 0, piece.Length)
                outStream.Flush()
                total += piece.Length
                Dim due = CInt(total * 1000 / bytesPerSecond - clock.ElapsedMilliseconds)
                If due > 0 Then Thread.Sleep(due)
            Next
        End SyncLock
        Log.Line("-> " & what & " (" & total & " bytes at " & baud & " baud, " &
                 (clock.ElapsedMilliseconds / 1000.0).ToString("0.0") & " s)")
    End Sub
End Class

''' <summary>What the stand-in says on stdout: every byte it got, every packet it sent.</summary>
Public Module Log
    Private ReadOnly gate As New Object()

    Public Sub Line(text As String)
        SyncLock gate
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
        End SyncLock
    End Sub

    Public Function Hex(data As Byte(), Optional max As Integer = 32) As String
        Dim n = Math.Min(data.Length, max)
        Dim sb As New Text.StringBuilder()
        For i = 0 To n - 1
            sb.Append(data(i).ToString("X2")).Append(" "c)
        Next
        If data.Length > max Then sb.Append("...")
        Return sb.ToString().TrimEnd()
    End Function

    Public Sub Sent(what As String, data As Byte())
        Line("-> " & what & " (" & data.Length & " bytes: " & Hex(data, 24) & ")")
    End Sub
End Module
