' Stand-in for a fibre-optic test instrument (not the real device).
' Screen: the virtual interface the VI windows (frmOTDRVI, frmOVPVI, frmOSAVI, frmTLSVI,
' frmOTR700VI, frm8100VI) mirror. The stand-in keeps a small menu as its screen, draws it from that
' state and sends it as the run-length frames the windows decode: 'G' (palette 0) or 'H' (palette
' 1) + FF + u16 checksum (byte sum mod 65536) + u32 length + (count, palette index) pairs,
' pixels row-major from the top left. Keys, touches and frame requests change the menu or ask for
' the next frame, so a key sent shows up in the next frame.

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text

Public Class Screen
    Private ReadOnly model As Byte
    Private ReadOnly modelName As String
    Private ReadOnly link As HostLink
    Private ReadOnly items As String() = {"Scan", "Events", "Files", "LTS", "Setup", "About"}
    Private marked As Integer
    Private opened As String = ""
    Private lastInput As String = "none"
    Private frameCount As Integer
    ''' <summary>True between the window's 03 and its 04 (or a shutdown).</summary>
    Private active As Boolean
    Private collecting As Byte                 ' 12 (touch) or 3B (speed) while their bytes come
    Private collected As New List(Of Byte)
    Private speedAcked As Boolean              ' the new rate was acked: the next 4B asks for a test frame
    ''' <summary>Lead byte of the frames; BADFRAME spoils the checksum of the next one.</summary>
    Private ReadOnly Kind As Char = "G"c
    Private Spoil As Boolean

    ''' <summary>The first eight entries of the windows' built-in palette 0 (BuildPalette), whose
    ''' order the menu's indices follow; PAL 1 sends them with a dark blue background instead of black.</summary>
    Private Shared ReadOnly BuiltIn As Color() = {Color.FromArgb(0, 0, 0), Color.FromArgb(255, 0, 0), Color.FromArgb(255, 255, 0),
        Color.FromArgb(0, 255, 0), Color.FromArgb(0, 255, 255), Color.FromArgb(0, 0, 255), Color.FromArgb(255, 0, 255), Color.FromArgb(255, 255, 255)}
    Private Shared ReadOnly Pal1Background As Color = Color.FromArgb(0, 32, 96)
    Private Const Back As Byte = 0, Yellow As Byte = 2, Green As Byte = 3, Cyan As Byte = 4, Blue As Byte = 5, White As Byte = 7

    Public Sub New(modelByte As Byte, name As String, hostLink As HostLink)
        model = modelByte : modelName = name : link = hostLink
        ' The 8100 window has no palette 0 (F and G frames draw black) and reads the 'K' that
        ' answers its Connect button as a palette 4 frame: its frames select palette 1 each time.
        If model = &HD Then Kind = "H"c
    End Sub

    ''' <summary>OVP, OTR700 (Bobcat, OVR, OV4) and 8100 (OSR-80) screens are upright 240 x 320.</summary>
    Private ReadOnly Property Portrait As Boolean
        Get
            Return model = &H1 OrElse model = &HC OrElse model = &HE OrElse model = &H19 OrElse model = &HD
        End Get
    End Property

    ''' <summary>OTDR, OVP, OSA and TLS windows wait for a one-byte answer after each touch byte but
    ''' the last; OTR700 and 8100 do not.</summary>
    Private ReadOnly Property AcksTouch As Boolean
        Get
            Return model <= &H3 OrElse model = &HA
        End Get
    End Property

    ''' <summary>Takes the byte if it belongs to the virtual interface; 04 ends the session but is left
    ''' to the instrument (which announces itself again).</summary>
    Public Function Takes(b As Byte) As Boolean
        If collecting <> 0 Then
            collected.Add(b)
            If collecting = &H12 Then
                If collected.Count < 4 Then
                    Ack()
                Else
                    Dim x = collected(0) * 256 + collected(1), y = collected(2) * 256 + collected(3)
                    collecting = 0
                    Touch(x, y)
                End If
            Else
                collecting = 0
                speedAcked = True
                link.Send({&H4B}, "ack of speed scale " & b & " (" & CInt(12500000 / (b + 1)) & " baud)")
            End If
            Return True
        End If
        If b = &H4 Then active = False : Return False
        If Not active Then Return False
        Select Case b
            Case &H3
                Connect()
            Case &H1E, &H28
                ' Start streaming: palette 1, then a frame that selects it. The 8100 reads the
                ' palette packet as its answer to 28. OSA and TLS windows have no palette packets.
                link.Send(Palette(), "PAL 1 (768 bytes)")
                SendFrame("H"c)
            Case &HC8
                ' Drawing takes a moment: a window that has just refused a frame has read its rest first.
                Threading.Thread.Sleep(50)
                SendFrame(Kind)
            Case &H12
                collecting = &H12 : collected.Clear()
                Ack()
            Case &H3B
                collecting = &H3B : collected.Clear()
                link.Send({&H4B}, "ack of speed change")
            Case &H4B
                If speedAcked Then speedAcked = False : SendFrame(Kind)
            Case &H1
                link.Send({&H4B}, "ack of shutdown")
            Case &HFF
                Log.Line("shut down by the host")
                active = False
            Case &HF4 To &HFE, &HCE
                Key(b)
            Case &H1F To &H22
                ' the OTDR/OVP windows acknowledge palette packets
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>03 from a VI window: the session starts.</summary>
    Public Sub Connect()
        active = True
        ' The 8100 window wants 'K' first; the others wait for "OK" (or take any byte).
        link.Send(System.Text.Encoding.ASCII.GetBytes(If(model = &HD, "K", "OK")), "VI connect answer")
        Threading.Thread.Sleep(100) ' awake: the window has read the answer before a frame comes
    End Sub

    Private Sub Ack()
        If AcksTouch Then link.Send({&H4B}, "ack of touch byte")
    End Sub

    Private Sub Key(b As Byte)
        Select Case b
            Case &HF4 : marked = (marked + items.Length - 1) Mod items.Length : lastInput = "Up"
            Case &HF5 : marked = (marked + 1) Mod items.Length : lastInput = "Down"
            Case &HF6 : opened = "" : lastInput = "Left"
            Case &HF7 : lastInput = "Right"
            Case &HF8 : opened = items(marked) : lastInput = "Enter"
            Case Else : lastInput = "key " & b.ToString("X2")
        End Select
        SendFrame(Kind)
    End Sub

    Private Sub Touch(x As Integer, y As Integer)
        lastInput = "touch " & x & "," & y
        Dim line = (y - 40) \ 24
        If line >= 0 AndAlso line < items.Length Then marked = line
        SendFrame(Kind)
    End Sub

    ''' <summary>BADFRAME from stdin.</summary>
    Public Sub SpoilNextFrame()
        Spoil = True
        Log.Line("frames: " & Kind & ", next one with a wrong checksum")
    End Sub

    Private Shared Function Palette() As Byte()
        Dim p(3 + 1 + 768 - 1) As Byte
        System.Text.Encoding.ASCII.GetBytes("PAL").CopyTo(p, 0)
        p(3) = 1
        For i = 0 To 7
            Dim c = If(i = 0, Pal1Background, BuiltIn(i))
            p(4 + i * 3) = c.R : p(5 + i * 3) = c.G : p(6 + i * 3) = c.B
        Next
        Return p
    End Function

    Private Sub SendFrame(lead As Char)
        frameCount += 1
        Dim frame = Encode(lead, Draw(), Spoil)
        link.Send(frame, "frame " & frameCount & " '" & lead & "'" & If(Spoil, " with a wrong checksum", "") & ", marked " & items(marked))
        Spoil = False
    End Sub

    ''' <summary>The screen as palette indices, row-major from the top left.</summary>
    Private Function Draw() As Byte()
        Dim w = If(Portrait, 240, 320), h = If(Portrait, 320, 240)
        Using bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb), g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 11, FontStyle.Regular, GraphicsUnit.Pixel)
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
            g.Clear(BuiltIn(Back))
            g.FillRectangle(New SolidBrush(BuiltIn(Blue)), 0, 0, w, 24)
            g.DrawString(modelName & " stand-in", f, New SolidBrush(BuiltIn(White)), 4, 5)
            If opened <> "" Then
                g.DrawString(opened, f, New SolidBrush(BuiltIn(Yellow)), 10, 40)
                g.DrawString("Left: back to the menu", f, New SolidBrush(BuiltIn(White)), 10, 64)
            Else
                For i = 0 To items.Length - 1
                    If i = marked Then g.FillRectangle(New SolidBrush(BuiltIn(Yellow)), 0, 40 + i * 24, w, 24)
                    g.DrawString(items(i), f, New SolidBrush(BuiltIn(If(i = marked, Back, White))), 10, 44 + i * 24)
                Next
            End If
            g.DrawString("last: " & lastInput, f, New SolidBrush(BuiltIn(Green)), 4, h - 40)
            g.DrawString("frame " & frameCount, f, New SolidBrush(BuiltIn(Cyan)), 4, h - 20)
            Dim indices(w * h - 1) As Byte
            Dim lookup = BuiltIn.Select(Function(c, i) New With {.Argb = c.ToArgb(), .Index = CByte(i)}).ToDictionary(Function(e) e.Argb, Function(e) e.Index)
            For y = 0 To h - 1
                For x = 0 To w - 1
                    Dim c = bmp.GetPixel(x, y), found As Byte
                    ' text edges that are not one of the eight colours take the nearest
                    If Not lookup.TryGetValue(c.ToArgb(), found) Then found = CByte(Enumerable.Range(0, 8).OrderBy(Function(k) (CInt(c.R) - BuiltIn(k).R) ^ 2 + (CInt(c.G) - BuiltIn(k).G) ^ 2 + (CInt(c.B) - BuiltIn(k).B) ^ 2).First())
                    indices(y * w + x) = found
                Next
            Next
            Return indices
        End Using
    End Function

    ''' <summary>A frame: runs of at most 255 pixels as (count, index) pairs behind the lead byte,
    ''' the FF marker and checksum, and the u32 length.</summary>
    Private Shared Function Encode(lead As Char, indices As Byte(), spoil As Boolean) As Byte()
        Dim data As New List(Of Byte)
        Dim i = 0
        While i < indices.Length
            Dim n = 1
            While n < 255 AndAlso i + n < indices.Length AndAlso indices(i + n) = indices(i)
                n += 1
            End While
            data.Add(CByte(n)) : data.Add(indices(i))
            i += n
        End While
        Dim sum = data.Sum(Function(b) CInt(b)) Mod 65536
        If spoil Then sum = (sum + 1) Mod 65536
        Dim head As New List(Of Byte) From {CByte(AscW(lead)), CByte(&HFF), CByte(sum >> 8), CByte(sum And &HFF)}
        Dim len = data.Count
        head.AddRange({CByte(len >> 24), CByte((len >> 16) And &HFF), CByte((len >> 8) And &HFF), CByte(len And &HFF)})
        Return head.Concat(data).ToArray()
    End Function
End Class
