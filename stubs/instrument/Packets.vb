' Stand-in for a fibre-optic test instrument (not the real device).
' Packets: builds the byte sequences the instrument sends, in the framing PriteNor's parsers read
' (FindCommands in frmMain.ConnectionManager.vb, and the handlers named at each function). Integers are
' big-endian. Every payload comes from HeldFiles.

Imports System.Text

Public Module Packets
    Public Const OsaMarker As String = "TTI 8100 OSA"
    Public Const DumpMarker As String = "Debug_DumpDataflash"

    Private Function Join(ParamArray parts As Object()) As Byte()
        Dim ms As New IO.MemoryStream()
        For Each p In parts
            Dim b = If(TypeOf p Is String, Encoding.ASCII.GetBytes(DirectCast(p, String)),
                    If(TypeOf p Is Byte, New Byte() {DirectCast(p, Byte)}, DirectCast(p, Byte())))
            ms.Write(b, 0, b.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function U16(v As Integer) As Byte()
        Return {CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    Private Function U32(v As Integer) As Byte()
        Return {CByte((v >> 24) And &HFF), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    ' ------------------------------------------------------------ discovery (ConnectionManager, frmMain.ConnectionManager.vb)
    ''' <summary>"TTI" + b while idle; the host takes 1e8 / ((b + 1) * 8) baud
    ''' (BRRToBaudRate, frmMain.OvxFileSaveAndNodes.vb).</summary>
    Public Function Hello(rate As Byte) As Byte()
        Return Join("TTI", rate)
    End Function

    ''' <summary>Answer to 0xCB: 'M', model byte, version high, version low.</summary>
    Public Function ModelAnswer(model As Byte, version As Integer) As Byte()
        Return Join("M", model, U16(version))
    End Function

    ' ------------------------------------------------------------ instrument-started downloads
    ''' <summary>START: "START", u16 record size, u16 count, count x 8448-byte OVX records
    ''' (DownloadTraceFiles, frmMain.TraceScopeOsaDownloads.vb); each lands as &lt;name&gt;.TRC.</summary>
    Public Function StartTraces(traces As IList(Of Byte())) As Byte()
        Return Join("START", U16(HeldFiles.TraceRecordSize), U16(traces.Count), traces.SelectMany(Function(t) t).ToArray())
    End Function

    ''' <summary>LTS: "LTS", then 10000 positions x 24 bytes, four slots of {wavelength u16, cal
    ''' i16, output i16} in hundredths (LTS_Download, frmMain.LtsLoad7000AAndDownload.vb); lands as a dated .lts.</summary>
    Public Function LtsTable(readings As IEnumerable(Of LtsReading)) As Byte()
        Dim table(10000 * 24 - 1) As Byte
        For Each r In readings
            If r.Position < 0 OrElse r.Position >= 10000 OrElse r.Slot > 3 Then Continue For
            Dim at = r.Position * 24 + r.Slot * 6
            Array.Copy(U16(r.Wavelength), 0, table, at, 2)
            Array.Copy(U16(Hundredths(r.Cal)), 0, table, at + 2, 2)
            Array.Copy(U16(Hundredths(r.Output)), 0, table, at + 4, 2)
        Next
        Return Join("LTS", table)
    End Function

    Private Function Hundredths(v As Double) As Integer
        Return CInt(Math.Max(-32768, Math.Min(32767, Math.Round(v * 100)))) And &HFFFF
    End Function

    ''' <summary>The 7000-A (and 5000-A/5100-A) header: marker, u8 name length, name, u32 length,
    ''' data (Download7000ALTSFile/7000ASCPFile in frmMain.ContextMenuAndDownloads.vb, Download5000ALTSFile/5100SCPFile/
    ''' 7000ASORFile in frmMain.FileListAndDownloads.vb).</summary>
    Public Function Named(marker As String, name As String, data As Byte(), Optional lengthField As Integer = -1) As Byte()
        Dim n = Encoding.ASCII.GetBytes(If(name.Length > 0, name, "file"))
        If n.Length > 255 Then ReDim Preserve n(254)
        Return Join(marker, CByte(n.Length), n, U32(If(lengthField < 0, data.Length, lengthField)), data)
    End Function

    ''' <summary>7000A_SOR: the program keeps (length - 41) bytes ("the PJT header",
    ''' Download7000ASORFile), so the length field counts 41 bytes more than the .sor that follows.</summary>
    Public Function Sor7000A(name As String, sor As Byte()) As Byte()
        Return Named("7000A_SOR", name, sor, sor.Length + 41)
    End Function

    ''' <summary>7000A_PJT: u8 length + project name; the program makes that folder and downloads
    ''' into it from then on (Download7000APJTFile).</summary>
    Public Function Project7000A(name As String) As Byte()
        Dim n = Encoding.ASCII.GetBytes(name)
        Return Join("7000A_PJT", CByte(n.Length), n)
    End Function

    ''' <summary>7000A_SCP/5100A_SCP data: 240x200 RGB triplets, rows top-down.</summary>
    Public Function Rgb240x200(img As RgbImage) As Byte()
        Return img.Resample(240, 200).Pixels
    End Function

    ''' <summary>SCP: "SCP", u8 count, count x 65120 grey bytes (296x220); the program puts them
    ''' after a bottom-up BMP header as SCOPEn.bmp (DownloadScopeFiles, frmMain.TraceScopeOsaDownloads.vb).</summary>
    Public Function Scp(images As IList(Of RgbImage)) As Byte()
        Dim ms As New IO.MemoryStream()
        For Each img In images
            Dim s = img.Resample(296, 220)
            For y = 219 To 0 Step -1
                For x = 0 To 295
                    ms.WriteByte(s.Grey(x, y))
                Next
            Next
        Next
        Return Join("SCP", CByte(images.Count), ms.ToArray())
    End Function

    ''' <summary>SCOPE (the video scope's answer to 0x10): "SCOPE", u8 count, then always 100
    ''' packets of 54912 bytes; a packet holding a file starts with 0xAA and a 12-byte name, and
    ''' has grey pixels from byte 23 (240 wide, bottom-up) in the code ScopeToRGBConvert undoes
    ''' (DownloadScope2Files, frmMain.TraceScopeOsaDownloads.vb). Other packets are skipped by the program.</summary>
    Public Function Scope(images As IList(Of RgbImage), names As IList(Of String)) As Byte()
        Const PacketSize = 54912
        Dim n = Math.Min(images.Count, 100)
        Dim all(100 * PacketSize - 1) As Byte
        For i = 0 To n - 1
            Dim p = i * PacketSize
            all(p) = &HAA
            Dim nm = Encoding.ASCII.GetBytes(names(i).PadRight(12).Substring(0, 12))
            Array.Copy(nm, 0, all, p + 1, 12)
            Dim s = images(i).Resample(240, 228)
            Dim k = p + 23
            For y = 227 To 0 Step -1
                For x = 0 To 239
                    all(k) = ScopeByte(s.Grey(x, y)) : k += 1
                Next
            Next
            While k < p + PacketSize
                all(k) = ScopeByte(0) : k += 1
            End While
        Next
        Return Join("SCOPE", CByte(n), all)
    End Function

    ''' <summary>Grey level to the scope's pixel code: ScopeToRGBConvert maps 176-239 to
    ''' (v - 176) * 4 and 240+ to white, and throws on values below 160.</summary>
    Private Function ScopeByte(grey As Byte) As Byte
        Return If(grey >= 252, CByte(240), CByte(176 + grey \ 4))
    End Function

    ' ------------------------------------------------------------ answers to host requests
    ''' <summary>Answer to '&lt;' (frmDebug): the marker, u32 length, data
    ''' (Debug_ReceiveDataflashDump, frmMain.ConnectionManager.vb).</summary>
    Public Function DataflashDump(data As Byte()) As Byte()
        Return Join(DumpMarker, U32(data.Length), data)
    End Function

    ''' <summary>LTS-1500 answer line to 0x12: SendCommand (frmMain.ConnectionTestAndLts1500.vb) resends the command up
    ''' to five times, discarding input, until the line it reads is "f".</summary>
    Public Function Lts1500Ack() As Byte()
        Return Encoding.ASCII.GetBytes("f" & vbLf)
    End Function

    Private ReadOnly Lts1500Wavelengths As Integer() = {850, 1300, 1310, 1490, 1550, 1625}

    ''' <summary>LTS-1500 readings, 2000 records x 3 (DownloadLTS1500Files, frmMain.ConnectionTestAndLts1500.vb; decoder
    ''' DecodeStupidOldLTSFormatBytes, MainForm.vb):
    ''' flags char '@' + (AutoTest 4, not dBm 2, negative 1), wavelength char '@' + index (+8 over
    ''' range), four digits (tens, units, tenths, hundredths), CR. A missing reading is one
    ''' character outside '@'..'G' and CR.</summary>
    Public Function Lts1500Readings(readings As IList(Of LtsReading)) As List(Of Byte())
        Dim found As New Dictionary(Of Integer, LtsReading)
        For Each r In readings
            If r.Slot <= 2 Then found(r.Position * 3 + r.Slot) = r
        Next
        Dim list As New List(Of Byte())
        For i = 0 To 1999
            For j = 0 To 2
                Dim r As LtsReading
                Dim wi = -1
                If found.TryGetValue(i * 3 + j, r) Then wi = Array.IndexOf(Lts1500Wavelengths, r.Wavelength)
                If wi < 0 Then
                    list.Add(Encoding.ASCII.GetBytes("-" & vbCr))
                    Continue For
                End If
                Dim over = Math.Abs(r.Cal) > 99.99
                Dim digits = If(over, 9999, CInt(Math.Round(Math.Abs(r.Cal) * 100)))
                Dim flags = ChrW(&H40 Or If(r.Cal < 0, 1, 0))
                Dim wave = ChrW(&H40 + wi + If(over, 8, 0))
                list.Add(Encoding.ASCII.GetBytes(flags & wave & digits.ToString("0000") & vbCr))
            Next
        Next
        Return list
    End Function
End Module
