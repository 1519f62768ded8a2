' Adds to the main form a line interpreter that drives a tunable source over SerialPort1, plus the
' LTS tab's menu bar, tool bar, grid clicks and context-menu handlers. TLS_ParseLine turns a
' "Command(parameters)" line into a byte exchange. It writes one command byte, waits for &H4B,
' writes any parameter bytes and then waits for &H44. SetupAndFire re-enters TLS_ParseLine with
' simpler commands, and the Run cases hand a script text box to RunScriptThreadMain.
' LTS_ToolBarClickHandler finds the clicked button by its position in MainToolStrip, so it depends
' on the order in which LTS_DrawToolBar adds items. A left click in the grid swaps a cell's Value
' and Tag, while a right click selects the row and opens LTSContextMenuStrip, whose Opening
' handler refreshes its first item.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Interprets one script line and returns True only when a Run command names the same script
    ''' that fromScript identifies. Every other handled or unhandled line returns False. Only
    ''' extracting the command name is guarded, so a bad parameter, such as a missing ")", empty
    ''' parentheses or non-numeric text, throws to the caller.
    ''' </summary>
    Public Function TLS_ParseLine(ByVal line As String, ByVal fromScript As Integer) As Boolean
        ' Only b(0) is ever filled, and each Write sends just that one byte.
        Dim b(1) As Byte

        ' Nothing and the empty string leave the function at once with the default result False.
        If line Is Nothing Then Exit Function
        If line = "" Then Exit Function

        Dim fCommand As String

        'Get the command from the line
        'Command(Parameter1,Parameter2)
        '--------
        Try
            ' The command is the text before the first "(", so "Wait(50)" gives "Wait". A line
            ' with no "(" makes IndexOf return -1, and Substring then throws, which is caught and
            ' returns False.
            fCommand = line.Substring(0, line.IndexOf("("c))
        Catch
            Exit Function
        End Try


        ' Any command name not listed below falls through the Select and returns False without
        ' touching the port.
        Select Case fCommand
            Case "SetBeginning"
                Dim par1 As String

                ' par1 is the text between the "(" that follows the command and the first ")", so
                ' "SetBeginning(ch_12)" gives "ch_12".
                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                ' The first letter picks the parameter kind. The substrings below drop three
                ' characters for "c" and "w" and four for "f", which matches the "ch_", "wl_" and
                ' "frq_" prefixes that SetupAndFire builds.
                If par1(0) = "c" Then
                    'This is a channel
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim ch As Int32

                    ' Convert.ToUInt16 accepts 0 to 65535 and throws on negative or non-numeric
                    ' text, so "ch_12" gives 12.
                    ch = Convert.ToUInt16(par1)

                    ' The command byte goes out first. The parameter must not be sent until the
                    ' instrument acknowledges it.
                    b(0) = &H64

                    SerialPort1.Write(b, 0, 1)

                    ' Polls BytesToRead and discards every byte until an &H4B arrives. The call
                    ' does not return until that byte is read.
                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply1 As Byte
                            reply1 = SerialPort1.ReadByte()

                            If reply1 = &H4B Then
                                Exit Do
                            End If
                        End If
                    Loop

                    ' The channel goes out as a single byte. A channel above 255 cannot convert to
                    ' Byte and throws before anything is written.
                    b(0) = ch

                    SerialPort1.Write(b, 0, 1)

                    ' The exchange ends only when &H44 is read, so the next command line cannot
                    ' start its exchange before the instrument signals completion.
                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply2 As Byte
                            reply2 = SerialPort1.ReadByte()

                            If reply2 = &H44 Then
                                Exit Do
                            End If
                        End If
                    Loop


                ElseIf par1(0) = "w" Then
                    'This is a wavelength in nm x.xx
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim wl As Double
                    wl = Convert.ToDouble(par1)
                    ' Scaling by 100 keeps two decimals as an integer: "wl_1550.12" becomes
                    ' 1550.12 and then 155012. Convert.ToUInt32 rounds to the nearest whole
                    ' number, with halves going to even, and a negative wavelength throws.
                    wl = wl * 100
                    Dim wlbe As UInt32
                    wlbe = Convert.ToUInt32(wl)
                    ' Same handshake as the channel case, but with a different command byte and
                    ' four parameter bytes instead of one.
                    b(0) = &H65

                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply1 As Byte
                            reply1 = SerialPort1.ReadByte()

                            If reply1 = &H4B Then
                                Exit Do
                            End If
                        End If
                    Loop

                    ' The wavelength goes out as the four bytes of wlbe, high byte first: 155012 is
                    ' sent as &H00, &H02, &H5D then &H84.
                    b(0) = wlbe >> 24
                    SerialPort1.Write(b, 0, 1)
                    ' Masking with &HFF keeps only the low 8 bits, so each shifted piece fits in
                    ' one byte.
                    b(0) = (wlbe >> 16) And &HFF
                    SerialPort1.Write(b, 0, 1)
                    b(0) = (wlbe >> 8) And &HFF
                    SerialPort1.Write(b, 0, 1)
                    b(0) = wlbe And &HFF
                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply2 As Byte
                            reply2 = SerialPort1.ReadByte()

                            If reply2 = &H44 Then
                                Exit Do
                            End If
                        End If
                    Loop

                ElseIf par1(0) = "f" Then
                    'This is a frequency
                    par1 = par1.Substring(4, par1.Length - 4)
                    ' The "frq_" prefix is four characters, so "frq_193.1" leaves "193.1", which
                    ' becomes 19310 after scaling.
                    Dim fr As Double
                    fr = Convert.ToDouble(par1)
                    fr = fr * 100
                    Dim frbe As UInt32
                    frbe = Convert.ToUInt32(fr)
                End If
                Exit Select
            ' SetEnding parses its parameter the same way as SetBeginning, and its channel
            ' exchange uses command byte &H67.
            Case "SetEnding"
                Dim par1 As String

                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                If par1(0) = "c" Then
                    'This is a channel
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim ch As Int32

                    ch = Convert.ToUInt16(par1)

                    b(0) = &H67

                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply1 As Byte
                            reply1 = SerialPort1.ReadByte()

                            If reply1 = &H4B Then
                                Exit Do
                            End If
                        End If
                    Loop

                    b(0) = ch

                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply2 As Byte
                            reply2 = SerialPort1.ReadByte()

                            If reply2 = &H44 Then
                                Exit Do
                            End If
                        End If
                    Loop


                ElseIf par1(0) = "w" Then
                    'This is a wavelength in nm x.xx
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim wl As Double
                    ' Same culture-dependent parse and scaling by 100 as in SetBeginning, so
                    ' "wl_1310.5" gives 131050.
                    wl = Convert.ToDouble(par1)
                    wl = wl * 100
                    Dim wlbe As UInt32
                    wlbe = Convert.ToUInt32(wl)
                ElseIf par1(0) = "f" Then
                    'This is a frequency
                    par1 = par1.Substring(4, par1.Length - 4)
                    Dim fr As Double
                    fr = Convert.ToDouble(par1)
                    fr = fr * 100
                    Dim frbe As UInt32
                    frbe = Convert.ToUInt32(fr)

                End If
            ' SetCurrent is also what SetupAndFire calls first. Its channel exchange uses command
            ' byte &H6A with the same one-byte channel and the same &H4B and &H44 replies.
            Case "SetCurrent"
                Dim par1 As String

                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                If par1(0) = "c" Then
                    'This is a channel
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim ch As Int32

                    ch = Convert.ToUInt16(par1)

                    b(0) = &H6A

                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply1 As Byte
                            reply1 = SerialPort1.ReadByte()

                            If reply1 = &H4B Then
                                Exit Do
                            End If
                        End If
                    Loop

                    b(0) = ch

                    SerialPort1.Write(b, 0, 1)

                    Do While True
                        If SerialPort1.BytesToRead > 0 Then
                            Dim reply2 As Byte
                            reply2 = SerialPort1.ReadByte()

                            If reply2 = &H44 Then
                                Exit Do
                            End If
                        End If
                    Loop


                ElseIf par1(0) = "w" Then
                    'This is a wavelength in nm x.xx
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim wl As Double
                    wl = Convert.ToDouble(par1)
                    wl = wl * 100
                    Dim wlbe As UInt32
                    wlbe = Convert.ToUInt32(wl)
                ElseIf par1(0) = "f" Then
                    'This is a frequency
                    par1 = par1.Substring(4, par1.Length - 4)
                    Dim fr As Double
                    fr = Convert.ToDouble(par1)
                    fr = fr * 100
                    Dim frbe As UInt32
                    frbe = Convert.ToUInt32(fr)

                End If
            ' A parameterless exchange: the command byte is followed by the &H4B and &H44 waits,
            ' with nothing written between them.
            Case "NextChannel"
                b(0) = &H6F

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            ' Same parameterless shape as NextChannel, with command byte &H70.
            Case "PreviousChannel"
                b(0) = &H70

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            Case "SetPower"
                Dim par1 As String
                Dim pwr As Int32

                ' SetPower takes the whole text in parentheses as a bare number, with no prefix.
                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                ' The range is 0 to 65535, which is exactly what the two bytes sent below can
                ' carry.
                pwr = Convert.ToUInt16(par1)

                b(0) = &H6D

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                ' The power goes out high byte first, so 1000 is sent as &H03 then &HE8.
                b(0) = pwr >> 8

                SerialPort1.Write(b, 0, 1)

                b(0) = pwr And &HFF

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            Case "SetDwell"
                Dim par1 As String
                Dim dwell As Int32

                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                ' Same bare-number parse and 0 to 65535 range as SetPower.
                dwell = Convert.ToUInt16(par1)

                b(0) = &H6E

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                ' The dwell uses the same two-byte, high-first layout, so 300 is sent as &H01 then
                ' &H2C.
                b(0) = dwell >> 8

                SerialPort1.Write(b, 0, 1)

                b(0) = dwell And &HFF

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop

                Exit Select
            ' Parameterless exchange with command byte &H71. SetupAndFire issues it after the
            ' power is set.
            Case "EnableLaser"
                b(0) = &H71

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            ' Parameterless exchange with command byte &H72. SetupAndFire issues it after its
            ' Wait.
            Case "DisableLaser"
                b(0) = &H72

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            Case "SetupAndFire"
                Dim par1 As String
                Dim par2 As String
                Dim par3 As String

                ' Splits three comma-separated parameters. "SetupAndFire(ch_5,1000,50)" gives par1
                ' "ch_5", par2 "1000" and par3 "50". Fewer than two commas make IndexOf return -1,
                ' and Substring throws.
                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(",") - (fCommand.Length + 1))
                ' line is ByVal, so cutting it down here changes only this call's copy.
                line = line.Substring(line.IndexOf(",") + 1)
                par2 = line.Substring(0, line.IndexOf(","))
                line = line.Substring(line.IndexOf(",") + 1)
                par3 = line.Substring(0, line.IndexOf(")"c))

                If par1(0) = "c" Then
                    'This is a channel
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim ch As Int32

                    ' The conversion only checks that the channel is numeric before the
                    ' sub-commands run. par1, now without its prefix, is re-prefixed below.
                    ch = Convert.ToUInt16(par1)

                    ' Runs five lines in order through this same function with the same
                    ' fromScript. The laser stays enabled for par3 times 10 ms, so "50" means 500
                    ' ms, before it is disabled.
                    TLS_ParseLine("SetCurrent(ch_" & par1 & ")", fromScript)
                    TLS_ParseLine("SetPower(" & par2 & ")", fromScript)
                    TLS_ParseLine("EnableLaser()", fromScript)
                    TLS_ParseLine("Wait(" & par3 & ")", fromScript)
                    TLS_ParseLine("DisableLaser()", fromScript)

                ElseIf par1(0) = "w" Then
                    'This is a wavelength in nm x.xx
                    par1 = par1.Substring(3, par1.Length - 3)
                    Dim wl As Double
                    ' The parse checks the number, and "wl_" & par1 then rebuilds the parameter
                    ' text for SetCurrent.
                    wl = Convert.ToDouble(par1)
                    wl = wl * 100
                    Dim wlbe As UInt32
                    wlbe = Convert.ToUInt32(wl)

                    TLS_ParseLine("SetCurrent(wl_" & par1 & ")", fromScript)
                    TLS_ParseLine("SetPower(" & par2 & ")", fromScript)
                    TLS_ParseLine("EnableLaser()", fromScript)
                    TLS_ParseLine("Wait(" & par3 & ")", fromScript)
                    TLS_ParseLine("DisableLaser()", fromScript)

                ElseIf par1(0) = "f" Then
                    'This is a frequency
                    par1 = par1.Substring(4, par1.Length - 4)
                    Dim fr As Double
                    fr = Convert.ToDouble(par1)
                    fr = fr * 100
                    Dim frbe As UInt32
                    frbe = Convert.ToUInt32(fr)

                    ' The "frq_" prefix is restored here so that SetCurrent strips four characters
                    ' again.
                    TLS_ParseLine("SetCurrent(frq_" & par1 & ")", fromScript)
                    TLS_ParseLine("SetPower(" & par2 & ")", fromScript)
                    TLS_ParseLine("EnableLaser()", fromScript)
                    TLS_ParseLine("Wait(" & par3 & ")", fromScript)
                    TLS_ParseLine("DisableLaser()", fromScript)

                End If
            ' Parameterless exchange with command byte &H73.
            Case "StartAutoScan"
                b(0) = &H73

                SerialPort1.Write(b, 0, 1)

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply1 As Byte
                        reply1 = SerialPort1.ReadByte()

                        If reply1 = &H4B Then
                            Exit Do
                        End If
                    End If
                Loop

                Do While True
                    If SerialPort1.BytesToRead > 0 Then
                        Dim reply2 As Byte
                        reply2 = SerialPort1.ReadByte()

                        If reply2 = &H44 Then
                            Exit Do
                        End If
                    End If
                Loop
            Case "Wait"
                Dim par1 As String
                Dim wait As Int32

                par1 = line.Substring(fCommand.Length + 1, line.IndexOf(")"c) - (fCommand.Length + 1))
                ' Wait counts in steps of 10 ms, so Wait(50) sleeps 500 ms and the largest value,
                ' 65535, sleeps about 655 seconds.
                wait = Convert.ToUInt16(par1)

                ' Thread.Sleep blocks whichever thread runs the script, so no further lines run
                ' until it ends.
                System.Threading.Thread.Sleep(wait * 10)

                Exit Select
            Case "RunScript1"
                'Run the TLS Script File Subroutine
                If fromScript = 1 Then
                    Return True
                End If
                ' The script text box is passed to RunScriptThreadMain, which runs that script's
                ' lines.
                RunScriptThreadMain(Me.TLS_Script_TextBox)
                Exit Select
            Case "RunSub1"
                'Run the TLS Sub File 1 Subroutine
                If fromScript = 2 Then
                    Return True
                End If
                RunScriptThreadMain(Me.TLS_Sub1_TextBox)
            Case "RunSub2"
                'Run the TLS Sub File 2 Subroutine
                If fromScript = 3 Then
                    Return True
                End If
                RunScriptThreadMain(Me.TLS_Sub2_TextBox)
            Case "RunSub3"
                'Run the TLS Sub File 3 Subroutine
                If fromScript = 4 Then
                    Return True
                End If
                RunScriptThreadMain(Me.TLS_Sub3_TextBox)
        End Select


        ' Reached by every handled command except the self-run guards, and by any unknown command.
        Return False
    End Function

    ''' <summary>
    ''' Returns "ch_" plus the rounded number when Entry reads as a number above 0 and below 89.
    ''' Otherwise it returns the empty string.
    ''' </summary>
    Public Function TryParse_ChannelWavelengthFrequency(ByVal Entry As String) As String
        Dim value As Double

        Try
            ' Empty, non-numeric or culture-mismatched text makes the conversion throw, which
            ' becomes "".
            value = Convert.ToDouble(Entry)
        Catch
            Return ""
        End Try

        ' Values outside the open range from 0 to 89, such as 1550, skip the channel branch and
        ' give "".
        If value > 0 And value < 89 Then
            Dim avalue As Int32

            ' Convert.ToUInt16 rounds halves to even, so "12.6" gives "ch_13", "12.5" gives
            ' "ch_12" and "88.7" gives "ch_89".
            avalue = Convert.ToUInt16(value)

            Return "ch_" & avalue.ToString
        End If


        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the File and Help menus from scratch on each call, because both the strip and the
    ''' File and Help drop-downs are cleared first. Calling it again therefore never duplicates
    ''' items.
    ''' </summary>
    Public Sub LTS_DrawMenuBar()
        MainMenu.Items.Clear()
        'Master Menu Strip
        'Add Menus
        Menu_File.DropDownItems.Clear()
        Menu_File.DropDownItems.Add(Menu_File_Refresh)
        Menu_File.DropDownItems.Add(Menu_File_Open)
        Menu_File.DropDownItems.Add(Seperator1)
        Menu_File.DropDownItems.Add(Menu_File_Print)
        Menu_File.DropDownItems.Add(Menu_File_PrintPreview)
        Menu_File.DropDownItems.Add(Seperator3)
        Menu_File.DropDownItems.Add(Menu_File_Exit)
        MainMenu.Items.Add(Menu_File)

        'Help
        Menu_Help.DropDownItems.Clear()
        Menu_Help.DropDownItems.Add(Menu_Help_Upload)
        ' The firmware update and resource-file items appear only while connected and only when
        ' the model string matches one of these exact names.
        If (Connection.Connected = True) And (Connection.InstrumentModel = "FTE 7000-A (OTDR)" Or Connection.InstrumentModel = "OFT-3 v2 (OTDR)" Or Connection.InstrumentModel = "OTR-700 (OTDR)" Or Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Or Connection.InstrumentModel = "FTE 7000-A" Or Connection.InstrumentModel = "OFT-3 v2" Or Connection.InstrumentModel = "OTR-700" Or Connection.InstrumentModel = "OVR Bobcat II" Or Connection.InstrumentModel = "FTE-8100 (OSA)" Or _
                                    Connection.InstrumentModel = "FIS OSR-80 (OSA)" Or Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Or Connection.InstrumentModel = "??? (8100 OSA)" Or Connection.InstrumentModel = "FTE-5100-A" Or Connection.InstrumentModel = "FTE 5000-A" Or Connection.InstrumentModel = "OV4") Then
            'Upload 7000A firmware
            Menu_Help.DropDownItems.Add(Menu_Help_7000AFirmwareUpdate)
            Menu_Help.DropDownItems.Add(Menu_Help_LoadResourceFiles)
        End If
        Menu_Help.DropDownItems.Add(Seperator4)
        Menu_Help.DropDownItems.Add(Menu_Help_About)
        MainMenu.Items.Add(Menu_Help)

        ' Sets the form and the LTS tab page to the same background color.
        Me.BackColor = Color.LightYellow
        Me.LTS_Tab_Page.BackColor = Color.LightYellow
    End Sub

    ''' <summary>
    ''' Appends items without clearing MainToolStrip, so the strip must be empty beforehand.
    ''' LTS_ToolBarClickHandler reads Open, Print, Print Preview, Connect and Download LTS at
    ''' positions 0, 1, 2, 4 and 6.
    ''' </summary>
    Public Sub LTS_DrawToolBar()
        MainToolStrip.Items.Add(TSB_Open)
        MainToolStrip.Items.Add(TSB_Print)
        MainToolStrip.Items.Add(TSB_PrintPreview)

        ' The separators take positions 3 and 5. Moving or removing one shifts the positions the
        ' click handler tests.
        MainToolStrip.Items.Add(New ToolStripSeparator)

        MainToolStrip.Items.Add(TSB_Connect)

        MainToolStrip.Items.Add(New ToolStripSeparator)

        MainToolStrip.Items.Add(TSB_DownloadLTS)

        MainToolStrip.Items.Add(New ToolStripSeparator)

        MainToolStrip.Items.Add(TSB_LTS_JumpToLabel)
        MainToolStrip.Items.Add(TSB_LTS_JumpToTextBox)
        MainToolStrip.Items.Add(TSB_LTS_ShowWavelengthsLabel)
        MainToolStrip.Items.Add(TSB_LTS_chk850)
        MainToolStrip.Items.Add(TSB_LTS_chk1300)
        MainToolStrip.Items.Add(TSB_LTS_chk1310)
        MainToolStrip.Items.Add(TSB_LTS_chk1490)
        MainToolStrip.Items.Add(TSB_LTS_chk1550)
        MainToolStrip.Items.Add(TSB_LTS_chk1625)
        MainToolStrip.Items.Add(TSB_LTS_ViewLabel)
        MainToolStrip.Items.Add(TSB_LTS_ViewButton)

        ' The connection status item is added last, after the wavelength check boxes and view
        ' controls.
        MainToolStrip.Items.Add(TSB_ConnectionStatus)

    End Sub

    ''' <summary>
    ''' Maps a tool-strip click to an action by comparing the clicked item with fixed positions in
    ''' MainToolStrip. A click on any other position does nothing.
    ''' </summary>
    Public Sub LTS_ToolBarClickHandler(ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        If MainToolStrip.Items(0).Equals(e.ClickedItem) Then
            'Open
            SetFileDirectory()
        ElseIf MainToolStrip.Items(1).Equals(e.ClickedItem) Then
            'Print
            LTS_Print(False, Nothing)
        ElseIf MainToolStrip.Items(2).Equals(e.ClickedItem) Then
            'PrintPreview
            LTS_PrintPreview()
        ElseIf MainToolStrip.Items(4).Equals(e.ClickedItem) Then
            'Connect to Instrument/Disconnect From Instrument

            If Connection.Connected = False Then
                ' The Connect button opens nothing while no instrument is connected.
                Exit Sub
            End If

            'Start a virtual instrument display
            If Connection.InstrumentModel = "OVX (OTDR)" Then
                frmOTDRVI.Show()
            ElseIf Connection.InstrumentModel = "OVP (OTDR)" Then
                frmOVPVI.Show()
            ElseIf Connection.InstrumentModel = "CWDM (OSA)" Then
                frmOSAVI.Show()
            ElseIf Connection.InstrumentModel = "OSX (OSA)" Then
                frmOSAVI.Show()
            ElseIf Connection.InstrumentModel = "TLS (Tunable Source)" Then
                frmTLSVI.Show()
            ElseIf Connection.InstrumentModel = "FTE-8100 (OSA)" Then
                frm8100VI.Show()
            ElseIf Connection.InstrumentModel = "FIS OSR-80 (OSA)" Then
                frm8100VI.Show()
            ElseIf Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Then
                frm8100VI.Show()
            ElseIf Connection.InstrumentModel = "??? (8100 OSA)" Then
                frm8100VI.Show()
            End If
        ElseIf MainToolStrip.Items(6).Equals(e.ClickedItem) Then
            'LTS Download button
            DownloadLTS1500Files()
        End If
    End Sub

    Public Sub LTS_TreeViewDoubleClick()

    End Sub

    Public Sub LTS_TreeViewClick()
    End Sub

    ''' <summary>
    ''' A left click toggles a cell's displayed text, and a right click selects the row and opens
    ''' the LTS context menu at the cursor.
    ''' </summary>
    Public Sub LTS_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            'Left click
            'Test if this selected cell is in a enabled column
            If e.RowIndex < 0 Then
                ' A row index below 0 is the column header row, which has no cell to toggle.
                Exit Sub
            End If
            If e.ColumnIndex < 0 Then
                Exit Sub
            End If
            ' Only columns 0 to 5 toggle, and the header column (index below 0) is skipped just
            ' above.
            If e.ColumnIndex > 5 Then
                Exit Sub
            End If
            Dim fTempString As String

            ' The current text is held here so the swap below can put it into Tag.
            fTempString = DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value


            ' Value and Tag trade places, so a second click on the same cell shows the first text
            ' again.
            DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag
            DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag = fTempString
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            'Right Click
            'load a context menu
            If e.RowIndex < 0 Then
                Exit Sub
            End If

            ' Both checks set the same item, and the PrimaryTrace check runs second, so its result
            ' decides the final Enabled state.
            If LoadedTraces.Count = 0 Then
                LTS_CM_AssociateWithTrace.Enabled = False
            Else
                LTS_CM_AssociateWithTrace.Enabled = True
            End If
            If PrimaryTrace Is Nothing Then
                LTS_CM_AssociateWithTrace.Enabled = False
            Else
                LTS_CM_AssociateWithTrace.Enabled = True
            End If



            ' The whole clicked row is selected, so the menu actions work on the row under the
            ' cursor.
            DataGridView1.ClearSelection()
            For Each cell As DataGridViewCell In DataGridView1.Rows(e.RowIndex).Cells
                cell.Selected = True
            Next


            LTSContextMenuStrip.Show()
            ' SetBounds with BoundsSpecified.Location only moves the menu to the cursor, and the
            ' 100 by 100 size is ignored.
            LTSContextMenuStrip.SetBounds(Cursor.Position.X, Cursor.Position.Y, 100, 100, BoundsSpecified.Location)
        End If
    End Sub

    ''' <summary>
    ''' Runs each time the menu opens, so the first item's text and enabled state always follow the
    ''' current PrimaryTrace.
    ''' </summary>
    Public Sub LTSContextMenuStrip_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles LTSContextMenuStrip.Opening

        'Change associatewithprimarytrace text based on primarytrace existanace
        'Do this here so the text is properly updated on menu display
        If PrimaryTrace Is Nothing Then
            LTSContextMenuStrip.Items(0).Enabled = False
            LTSContextMenuStrip.Items(0).Text = "Associate With Primary Trace (No Trace Loaded)"
        Else
            LTSContextMenuStrip.Items(0).Enabled = True
            ' With a trace present, the first item is enabled and shows the text of that trace's
            ' tree node.
            LTSContextMenuStrip.Items(0).Text = "Associate With Primary Trace (" & PrimaryTrace.Node.Text & ")"
        End If

    End Sub

    Public Sub ViewLinkedLTSDataMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewLinkedLTSDataMenuItem.Click
        ' The viewer opens only when the selected node is labelled "[LTS Data]" and its parent's
        ' Name is the path of a file that exists.
        If TreeView1.SelectedNodes(0).Text = "[LTS Data]" AndAlso System.IO.File.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
            'View linked LTS file
            frmLTSView.Show()
        End If
    End Sub

    Public Sub SelectLinkedLTSDataMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectLinkedLTSDataMenuItem.Click
        ' Linking is not done from here. This only tells the user how to link a measurement
        ' through the LTS tab's context menu.
        MessageBox.Show("To link a previously downloaded loss test set measurement file to this trace file please open the LTS tab, select the file that contains the measurement, right click on the measurement set desired and click the appropriate link to file menu item.", "Notice", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
