' Stand-in for a fibre-optic test instrument (not the real device).
' HeldFiles: the files the pretend instrument "has in its memory", read from the paths given on
' the command line. Packets.vb builds every download from these; nothing is sent from fixed bytes.

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>One light-source reading of an LTS file: file position, slot (0-based), wavelength
''' in nm, calibration and output in dBm.</summary>
Public Structure LtsReading
    Public Position As Integer
    Public Slot As Integer
    Public Wavelength As Integer
    Public Cal As Double
    Public Output As Double
End Structure

''' <summary>A decoded .bmp: RGB triplets, rows top-down.</summary>
Public Class RgbImage
    Public Width As Integer
    Public Height As Integer
    Public Pixels As Byte()

    ''' <summary>Nearest-neighbour resize, so any .bmp fits the size a packet needs.</summary>
    Public Function Resample(w As Integer, h As Integer) As RgbImage
        Dim r As New RgbImage With {.Width = w, .Height = h, .Pixels = New Byte(w * h * 3 - 1) {}}
        For y = 0 To h - 1
            For x = 0 To w - 1
                Dim s = ((y * Height \ h) * Width + (x * Width \ w)) * 3
                Array.Copy(Pixels, s, r.Pixels, (y * w + x) * 3, 3)
            Next
        Next
        Return r
    End Function

    Public Function Grey(x As Integer, y As Integer) As Byte
        Dim i = (y * Width + x) * 3
        Return CByte((Pixels(i) * 299 + Pixels(i + 1) * 587 + Pixels(i + 2) * 114) \ 1000)
    End Function
End Class

Public Class HeldFiles
    ''' <summary>8448-byte OVX records (START download), one per --trace.</summary>
    Public ReadOnly Traces As New List(Of Byte())
    Public ReadOnly Bmps As New List(Of RgbImage)
    Public ReadOnly BmpNames As New List(Of String)
    Public LtsBytes As Byte()
    Public LtsName As String
    Public ReadOnly LtsReadings As New List(Of LtsReading)
    Public Osa As Byte()
    Public Sor As Byte()
    Public SorName As String
    Public Dataflash As Byte()
    ''' <summary>Raw bytes of everything held, the default dataflash dump.</summary>
    Public ReadOnly AllRaw As New List(Of Byte())

    Public Const TraceRecordSize As Integer = 8448
    Private Const NameAt As Integer = &H1FC0

    Public Shared Function BaseName(path As String) As String
        Return IO.Path.GetFileNameWithoutExtension(path)
    End Function

    ' ---------------------------------------------------------------- trace
    ''' <summary>An 8448-byte raw OVX record is held as it is; a TTI text trace (.TRC, the
    ''' program's own format, SaveOTDRFileFromOVXInstrumentFile in frmMain.OvxFileSaveAndNodes.vb) is packed back into a record.</summary>
    Public Sub AddTrace(path As String)
        Dim data = File.ReadAllBytes(path)
        AllRaw.Add(data)
        Dim head = Encoding.ASCII.GetString(data, 0, Math.Min(data.Length, 40))
        Dim rec As Byte()
        If head.StartsWith("[TTI Trace File]") Then
            rec = TraceFromText(Encoding.ASCII.GetString(data))
        ElseIf data.Length >= 8128 Then
            If data.Length <> TraceRecordSize Then Log.Line("note: " & path & " is " & data.Length & " bytes, sent as an 8448-byte record")
            rec = New Byte(TraceRecordSize - 1) {}
            Array.Copy(data, rec, Math.Min(data.Length, TraceRecordSize))
        Else
            Throw New InvalidDataException(path & ": neither a TTI text trace nor an 8448-byte raw record")
        End If
        If rec(NameAt) = 0 Then PutName(rec, NameAt, BaseName(path), 15)
        Traces.Add(rec)
    End Sub

    Private Shared Function Tag(text As String, name As String) As String
        Dim a = text.IndexOf("[" & name & "]", StringComparison.Ordinal)
        If a < 0 Then Return ""
        a += name.Length + 2
        Dim b = text.IndexOf("[/" & name & "]", a, StringComparison.Ordinal)
        If b < 0 Then Return ""
        Return text.Substring(a, b - a).Trim(ChrW(0), ChrW(13), ChrW(10), " "c)
    End Function

    Private Shared Function Num(s As String) As Integer
        Dim d As Double
        If Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CInt(Math.Round(d))
        Return 0
    End Function

    Private Shared Sub PutU16(rec As Byte(), at As Integer, v As Integer)
        rec(at) = CByte((v >> 8) And &HFF)
        rec(at + 1) = CByte(v And &HFF)
    End Sub

    Public Shared Sub PutName(rec As Byte(), at As Integer, name As String, max As Integer)
        Dim b = Encoding.ASCII.GetBytes(name)
        Array.Clear(rec, at, max + 1)
        Array.Copy(b, 0, rec, at, Math.Min(b.Length, max))
    End Sub

    Private Shared Function TraceFromText(text As String) As Byte()
        Dim rec(TraceRecordSize - 1) As Byte
        Dim lines = Tag(text, "TraceData").Split({ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To Math.Min(lines.Length, 4064) - 1
            PutU16(rec, i * 2, Math.Max(0, Math.Min(65535, Num(lines(i)))))
        Next
        PutName(rec, NameAt, Tag(text, "Name"), 15)
        rec(&H1FCF) = AscW("A"c)
        PutU16(rec, &H1FD0, Num(Tag(text, "Wavelength")))
        PutU16(rec, &H1FD2, Num(Tag(text, "IOR")))
        rec(&H1FD4) = CByte(Math.Max(0, Array.IndexOf({"Short", "Medium", "Long", "Extended"}, Tag(text, "PulseWidth"))))
        rec(&H1FD5) = CByte(If(Tag(text, "Range") = "Long", 1, 0))
        PutU16(rec, &H1FD6, Num(Tag(text, "Averages")))
        PutU16(rec, &H1FD8, Num(Tag(text, "CurrentAverage")))
        PutU16(rec, &H1FDA, Num(Tag(text, "ZeroOffset")) And &HFFFF)
        Dim t As DateTime
        If Not DateTime.TryParse(Tag(text, "TimeStamp"), CultureInfo.InvariantCulture, DateTimeStyles.None, t) AndAlso
           Not DateTime.TryParse(Tag(text, "TimeStamp"), t) Then t = DateTime.Now
        rec(&H1FDC) = CByte(t.Hour) : rec(&H1FDD) = CByte(t.Minute)
        rec(&H1FDE) = CByte(t.Month) : rec(&H1FDF) = CByte(t.Day) : rec(&H1FE0) = CByte(t.Year Mod 100)
        Return rec
    End Function

    ' ---------------------------------------------------------------- LTS
    ''' <summary>The .lts is held as raw bytes (7000A_LTS sends them as they are) and as readings
    ''' (the LTS and LTS-1500 downloads). Text files have &lt;Fpos.slot&gt; sections of wavelength,
    ''' cal, output (LTS_Download, frmMain.LtsLoad7000AAndDownload.vb); binary 7000A/5000A files (LTS_Load7000AFile) give one
    ''' position of four slots.</summary>
    Public Sub SetLts(path As String)
        LtsBytes = File.ReadAllBytes(path)
        LtsName = BaseName(path)
        AllRaw.Add(LtsBytes)
        LtsReadings.Clear()
        Dim text = Encoding.ASCII.GetString(LtsBytes)
        If text.StartsWith("7000_A_LTS") AndAlso LtsBytes.Length >= 43 Then
            For s = 0 To 3
                Dim at = 15 + s * 7
                AddReading(0, s, I16(LtsBytes, at), I16(LtsBytes, at + 2) / 100.0, I16(LtsBytes, at + 4) / 100.0)
            Next
            Return
        End If
        If text.StartsWith("5000_A_LTS") AndAlso LtsBytes.Length >= 66 Then
            For s = 0 To 3
                Dim at = &H10 + s * 9
                AddReading(0, s, CInt(LtsBytes(at)) << 8 Or LtsBytes(at + 1), I16(LtsBytes, at + 2) / 100.0, I16(LtsBytes, at + 4) / 100.0)
            Next
            Return
        End If
        Dim lines = text.Replace(vbCr, "").Split(ChrW(10))
        Dim sections As New List(Of LtsReading)
        Dim zeroBased = False
        Dim tagRe As New Regex("^<F(\d+)\.(\d+)>")
        For i = 0 To lines.Length - 4
            Dim m = tagRe.Match(lines(i).Trim())
            If Not m.Success Then Continue For
            Dim cal, out As Double
            If Not Double.TryParse(lines(i + 2).Trim().Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, cal) Then Continue For
            Double.TryParse(lines(i + 3).Trim().Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, out)
            Dim r As New LtsReading With {.Position = Integer.Parse(m.Groups(1).Value), .Slot = Integer.Parse(m.Groups(2).Value),
                                          .Wavelength = Num(lines(i + 1)), .Cal = cal, .Output = out}
            If r.Slot = 0 Then zeroBased = True
            sections.Add(r)
        Next
        ' The LTS download writes slots .1-.4, the LTS-1500 download writes .0-.2.
        For Each r In sections
            AddReading(r.Position, If(zeroBased, r.Slot, r.Slot - 1), r.Wavelength, r.Cal, r.Output)
        Next
        If LtsReadings.Count = 0 Then Log.Line("note: " & path & " holds no LTS readings")
    End Sub

    Private Sub AddReading(pos As Integer, slot As Integer, wl As Integer, cal As Double, out As Double)
        If wl <= 0 OrElse slot < 0 Then Return
        LtsReadings.Add(New LtsReading With {.Position = pos, .Slot = slot, .Wavelength = wl, .Cal = cal, .Output = out})
    End Sub

    Private Shared Function I16(b As Byte(), at As Integer) As Integer
        Dim v = CInt(b(at)) << 8 Or b(at + 1)
        Return If(v >= &H8000, v - &H10000, v)
    End Function

    ' ---------------------------------------------------------------- BMP
    Public Sub AddBmp(path As String)
        Dim data = File.ReadAllBytes(path)
        AllRaw.Add(data)
        Bmps.Add(DecodeBmp(data, path))
        BmpNames.Add(BaseName(path))
    End Sub

    ''' <summary>Uncompressed Windows bitmaps of 8, 24 or 32 bits a pixel.</summary>
    Private Shared Function DecodeBmp(d As Byte(), path As String) As RgbImage
        If d.Length < 54 OrElse d(0) <> AscW("B"c) OrElse d(1) <> AscW("M"c) Then Throw New InvalidDataException(path & ": not a .bmp")
        Dim offset = BitConverter.ToInt32(d, 10)
        Dim hdr = BitConverter.ToInt32(d, 14)
        Dim w = BitConverter.ToInt32(d, 18)
        Dim h = BitConverter.ToInt32(d, 22)
        Dim bpp = BitConverter.ToInt16(d, 28)
        Dim comp = BitConverter.ToInt32(d, 30)
        If (bpp <> 8 AndAlso bpp <> 24 AndAlso bpp <> 32) OrElse (comp <> 0 AndAlso comp <> 3) Then
            Throw New InvalidDataException(path & ": only uncompressed 8/24/32-bit .bmp files are read")
        End If
        Dim topDown = h < 0
        h = Math.Abs(h)
        Dim stride = ((w * bpp + 31) \ 32) * 4
        Dim img As New RgbImage With {.Width = w, .Height = h, .Pixels = New Byte(w * h * 3 - 1) {}}
        Dim pal = 14 + hdr
        For y = 0 To h - 1
            Dim row = offset + (If(topDown, y, h - 1 - y)) * stride
            For x = 0 To w - 1
                Dim b, g, r As Byte
                If bpp = 8 Then
                    Dim p = pal + d(row + x) * 4
                    b = d(p) : g = d(p + 1) : r = d(p + 2)
                Else
                    Dim p = row + x * (bpp \ 8)
                    b = d(p) : g = d(p + 1) : r = d(p + 2)
                End If
                Dim o = (y * w + x) * 3
                img.Pixels(o) = r : img.Pixels(o + 1) = g : img.Pixels(o + 2) = b
            Next
        Next
        Return img
    End Function

    ' ---------------------------------------------------------------- OSA, SOR, dataflash
    ''' <summary>An FTE-8100 .osa record is 1056 bytes that start with "TTI 8100 OSA" (the
    ''' program saves the record from its marker on: FindCommands, Download8100OSAFile) and carry
    ''' the name at offset 32.</summary>
    Public Sub SetOsa(path As String)
        Dim data = File.ReadAllBytes(path)
        AllRaw.Add(data)
        Osa = New Byte(1055) {}
        Array.Copy(data, Osa, Math.Min(data.Length, 1056))
        If data.Length <> 1056 Then Log.Line("note: " & path & " is " & data.Length & " bytes, sent as a 1056-byte record")
        Dim marker = Encoding.ASCII.GetBytes(Packets.OsaMarker)
        If Encoding.ASCII.GetString(Osa, 0, marker.Length) <> Packets.OsaMarker Then
            Log.Line("note: " & path & " does not start with """ & Packets.OsaMarker & """; the marker is put in front")
            Array.Copy(marker, Osa, marker.Length)
        End If
        If Osa(32) = 0 Then PutName(Osa, 32, BaseName(path), 15)
    End Sub

    Public Sub SetSor(path As String)
        Sor = File.ReadAllBytes(path)
        SorName = BaseName(path)
        AllRaw.Add(Sor)
    End Sub

    Public Sub SetDataflash(path As String)
        Dataflash = File.ReadAllBytes(path)
    End Sub

    ''' <summary>The dump answered to frmDebug: the --dataflash file, else the held trace records,
    ''' else all held files one after another.</summary>
    Public Function DumpImage() As Byte()
        If Dataflash IsNot Nothing Then Return Dataflash
        Return If(Traces.Count > 0, Traces, AllRaw).SelectMany(Function(b) b).ToArray()
    End Function
End Class
