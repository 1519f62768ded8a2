' Stand-in for a fibre-optic test instrument (not the real device).
' Program: command-line options and start-up. Usage text below; run.sh wraps it.

Imports System.Globalization

Public Class Options
    Public Port As String
    Public HostPort As String
    Public Model As Byte
    Public ModelName As String
    Public IsLts1500 As Boolean
    Public Version As Integer = 1
    Public Rate As Byte = &H18              ' 1e8 / ((0x18 + 1) * 8) = 500000 baud
    Public Mute As Boolean
    Public AfterConnect As String = ""

    ''' <summary>Model bytes the program knows (ConnectionManager, frmMain.ConnectionManager.vb).</summary>
    Public Shared ReadOnly Models As New Dictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase) From {
        {"ovx", &H0}, {"ovp", &H1}, {"tls", &H2}, {"osx", &H3}, {"scope", &H4}, {"cwdm", &HA}, {"fis-ovp", &HB},
        {"bobcat", &HC}, {"osr80", &HD}, {"ovr", &HE}, {"fte5100", &H14}, {"ov4", &H19}}

    Public ReadOnly Property Announces As Boolean
        Get
            Return Not Mute AndAlso Not IsLts1500
        End Get
    End Property

    Public Const Usage As String =
"Instrument.exe: a stand-in for one fibre-optic test instrument (not the real device), at the far
end of a pty pair whose other end PriteNor opens as /dev/ttyUSB<n>. Usually started by run.sh.

  --port PATH          the instrument end of the pty pair (e.g. /tmp/instrument0)   [required]
  --host-port PATH     PriteNor's end (/dev/ttyUSB<n>), watched so that announcements do
                       not pile up while the program has the port closed (run.sh sets it)
  --model M            ovx ovp tls osx scope cwdm fis-ovp bobcat osr80 ovr fte5100 ov4,
                       or a model byte (0x0C, 12); or lts1500                           [required]
  --version N          version answered to 0xCB, 0-65535 (OVX: 2000+ is OVX-E)    [1]
  --rate B             rate byte after ""TTI"": baud = 1e8/((B+1)*8)               [0x18 = 500000]
  --trace FILE         trace held: TTI text .TRC or 8448-byte raw record (repeatable)
  --lts FILE           .lts held (text <Fpos.slot> sections, or binary 7000_A_LTS/5000_A_LTS)
  --bmp FILE           .bmp held: scope image (repeatable; 8/24/32-bit uncompressed)
  --osa FILE           FTE-8100 .osa record (1056 bytes)
  --sor FILE           Telcordia .sor
  --dataflash FILE     answer to frmDebug's dump request     [the held traces, else all held files]
  --mute               never send anything (the program must stay disconnected)
  --after-connect CMDS commands to run 1.5 s after the host has asked for the model, e.g. ""START;LTS""
  --upload-dir DIR     where uploads the program sends are kept    [<temp>/instrument-uploads]

Commands on stdin, one per line or separated by ';': " & Instrument.CommandList & "
Received bytes and sent packets are printed on stdout."

    Private Shared Function ParseNumber(s As String) As Integer
        s = s.Trim()
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Integer.Parse(s.Substring(2), NumberStyles.HexNumber)
        If s.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then Return Integer.Parse(s.Substring(2), NumberStyles.HexNumber)
        Return Integer.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Parse(args As String(), held As HeldFiles) As Options
        Dim o As New Options()
        Dim modelGiven = False
        Dim i = 0
        While i < args.Length
            Dim a = args(i)
            Dim value As String = Nothing
            If a <> "--mute" AndAlso a <> "--help" Then
                If i + 1 >= args.Length Then Throw New ArgumentException(a & " needs a value")
                i += 1 : value = args(i)
            End If
            Select Case a
                Case "--port" : o.Port = value
                Case "--host-port" : o.HostPort = value
                Case "--model"
                    modelGiven = True
                    If value.Equals("lts1500", StringComparison.OrdinalIgnoreCase) Then
                        o.IsLts1500 = True : o.ModelName = "LTS-1500"
                    ElseIf Models.ContainsKey(value) Then
                        o.Model = Models(value) : o.ModelName = value
                    Else
                        o.Model = CByte(ParseNumber(value))
                        o.ModelName = Models.Where(Function(kv) kv.Value = o.Model).Select(Function(kv) kv.Key).FirstOrDefault()
                        If o.ModelName Is Nothing Then o.ModelName = "unknown to the program"
                    End If
                Case "--version" : o.Version = ParseNumber(value) And &HFFFF
                Case "--rate" : o.Rate = CByte(ParseNumber(value))
                Case "--trace" : held.AddTrace(value)
                Case "--lts" : held.SetLts(value)
                Case "--bmp" : held.AddBmp(value)
                Case "--osa" : held.SetOsa(value)
                Case "--sor" : held.SetSor(value)
                Case "--dataflash" : held.SetDataflash(value)
                Case "--mute" : o.Mute = True
                Case "--after-connect" : o.AfterConnect = value
                Case "--upload-dir" : o.UploadDir = value
                Case Else : Throw New ArgumentException("unknown option " & a)
            End Select
            i += 1
        End While
        If o.Port Is Nothing OrElse Not modelGiven Then Throw New ArgumentException("--port and --model are required")
        If o.Rate = &H4D Then Log.Line("note: rate byte 0x4D is 'M'; the program may read an announcement as the model answer")
        Return o
    End Function
End Class

Public Module Program
    Public Function Main(args As String()) As Integer
        Dim held As New HeldFiles()
        Dim opt As Options
        Try
            If args.Length = 0 OrElse args.Contains("--help") Then Console.WriteLine(Options.Usage) : Return If(args.Length = 0, 2, 0)
            opt = Options.Parse(args, held)
        Catch ex As Exception
            Console.Error.WriteLine("Instrument: " & ex.Message)
            Console.Error.WriteLine("(--help for the options)")
            Return 2
        End Try

        Log.Line("stand-in instrument: " & If(opt.IsLts1500, "LTS-1500 (answers 0x12 at 19200 baud)",
                 "model 0x" & opt.Model.ToString("X2") & " (" & opt.ModelName & "), version " & opt.Version &
                 ", announces TTI+0x" & opt.Rate.ToString("X2") & " (" & CInt(100000000.0 / ((opt.Rate + 1) * 8)) & " baud)") &
                 If(opt.Mute, ", MUTE", "") & ", on " & opt.Port)
        Log.Line("holds: " & held.Traces.Count & " trace(s), " & held.Bmps.Count & " bmp(s)" &
                 If(held.LtsBytes IsNot Nothing, ", lts " & held.LtsName & " (" & held.LtsReadings.Count & " readings)", "") &
                 If(held.Osa IsNot Nothing, ", osa", "") & If(held.Sor IsNot Nothing, ", sor " & held.SorName, "") &
                 If(held.Dataflash IsNot Nothing, ", dataflash image", ""))
        Dim link As HostLink
        Try
            link = New HostLink(opt.Port)
        Catch ex As Exception
            Console.Error.WriteLine("Instrument: cannot open " & opt.Port & ": " & ex.Message)
            Return 1
        End Try
        If opt.HostPort IsNot Nothing Then link.WatchHostEnd(opt.HostPort)
        Dim inst As New Instrument(opt, held, link)
        inst.Run()
        Return 0
    End Function
End Module
