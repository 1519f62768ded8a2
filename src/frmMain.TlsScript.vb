' Builds and runs scripts of laser-source commands on this form's TLS tab. The user picks a
' command in the combo box and fills up to three parameter boxes. TLS_CheckInput enables the add
' buttons only while those parameters are valid, and the add buttons append the command text to
' the main script box or to one of three sub boxes. Running a script starts a background thread
' that walks the box line by line, highlights each line on the UI thread and hands it to
' TLS_ParseLine. The four boxes are saved to and loaded from one text file, with a header line
' before each section.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "TLS"

    ''' <summary>
    ''' Runs each time a parameter box changes. Commands with no parameters (indices 5 to 9 and 12
    ''' to 15) fall through the Select and leave the add buttons as they were.
    ''' </summary>
    Public Sub TLS_CheckInput()
        Select Case TLS_Command_ComboBox.SelectedIndex
            ' The wavelength commands accept any text for which
            ' TryParse_ChannelWavelengthFrequency returns a non-empty string. These cases set the
            ' buttons in both directions.
            Case 0 'SetBeginning(Wavelength)
                If TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) <> "" Then
                    'Input OK
                    EnableAddButtons()
                Else
                    DisableAddButtons()
                End If

            Case 1 'SetEnding(Wavelength)
                If TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) <> "" Then
                    'Input OK
                    EnableAddButtons()
                Else
                    DisableAddButtons()
                End If

            Case 2 'SetCurrent(Wavelength)
                If TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) <> "" Then
                    'Input OK
                    EnableAddButtons()
                Else
                    DisableAddButtons()
                End If

            Case 3 'SetPower(Percentage of Max)
                ' The numeric cases disable the buttons first, so every early Exit Sub on bad
                ' input leaves them disabled.
                DisableAddButtons()
                Dim Temp As UInt16
                Try
                    ' Convert.ToUInt16 throws on empty, non-numeric, negative or above-65535 text,
                    ' and the Catch treats all of these as invalid.
                    Temp = Convert.ToUInt16(TLS_Parameter1_TextBox.Text)
                Catch
                    Exit Sub
                End Try

                ' The accepted range is 800 to 1400, both inclusive, as for SetupAndFire's power.
                If Temp >= 800 And Temp <= 1400 Then
                    'input OK
                    EnableAddButtons()
                End If

            Case 4 'SetDwell(Milliseconds)
                DisableAddButtons()
                Dim Temp As UInt16
                Try
                    Temp = Convert.ToUInt16(TLS_Parameter1_TextBox.Text)
                Catch
                    Exit Sub
                End Try

                ' Accepts 1 to 9999 inclusive. For example, "9999" enables the buttons, while "0"
                ' and "10000" leave them disabled.
                If Temp > 0 And Temp < 10000 Then
                    'input OK
                    EnableAddButtons()
                End If

            Case 10 'SetupAndFire(Wavelength, nm's to scan, step size(pm))
                DisableAddButtons()

                ' SetupAndFire needs all three boxes to be valid. It checks the wavelength, then
                ' the power in box 2, then the step size in box 3, and stops at the first failure.
                If TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) <> "" Then
                    Dim Temp As UInt16
                    Try
                        Temp = Convert.ToUInt16(TLS_Parameter2_TextBox.Text)
                    Catch
                        Exit Sub
                    End Try

                    If Temp >= 800 And Temp <= 1400 Then
                        Dim StepSize As UInt16
                        Try
                            StepSize = Convert.ToUInt16(TLS_Parameter3_TextBox.Text)
                        Catch
                            Exit Sub
                        End Try

                        ' The step size uses the same 1 to 9999 range as the dwell and wait
                        ' values.
                        If StepSize > 0 And StepSize < 10000 Then
                            'input OK
                            EnableAddButtons()
                        End If
                    End If
                End If

            Case 11 'Wait(Milliseconds)
                DisableAddButtons()
                Dim Temp As UInt16
                Try
                    Temp = Convert.ToUInt16(TLS_Parameter1_TextBox.Text)
                Catch
                    Exit Sub
                End Try

                If Temp > 0 And Temp < 10000 Then
                    'input OK
                    EnableAddButtons()
                End If

        End Select
    End Sub

    ''' <summary>
    ''' All three parameter boxes revalidate the whole command, because SetupAndFire depends on all
    ''' of them.
    ''' </summary>
    Sub TLS_Parameter1_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TLS_Parameter1_TextBox.TextChanged
        TLS_CheckInput()
    End Sub

    Sub TLS_Parameter2_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TLS_Parameter2_TextBox.TextChanged
        TLS_CheckInput()
    End Sub

    Sub TLS_Parameter3_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TLS_Parameter3_TextBox.TextChanged
        TLS_CheckInput()
    End Sub

    ''' <summary>
    ''' AddToTextBox is untyped, so its Text is reached by late binding. Any control with a Text
    ''' property works.
    ''' </summary>
    Sub AddToScriptOrSub(ByVal AddToTextBox)
        Dim TextToAdd As String = ""

        Select Case TLS_Command_ComboBox.SelectedIndex
            Case 0 'SetBeginning(Wavelength)
                ' The script receives the parsed value, not the raw typed text, so what is stored
                ' is whatever TryParse_ChannelWavelengthFrequency returns.
                TextToAdd = "SetBeginning(" & TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) & ")"

            Case 1 'SetEnding(Wavelength)
                TextToAdd = "SetEnding(" & TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) & ")"

            Case 2 'SetCurrent(Wavelength)
                TextToAdd = "SetCurrent(" & TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) & ")"

            Case 3 'SetPower(Percentage of Max)
                ' The numeric commands copy the box text as typed. This relies on TLS_CheckInput
                ' having kept the button disabled until the text parsed.
                TextToAdd = "SetPower(" & TLS_Parameter1_TextBox.Text & ")"

            Case 4 'SetDwell(Milliseconds)
                TextToAdd = "SetDwell(" & TLS_Parameter1_TextBox.Text & ")"

            Case 5 'NextChannel()
                TextToAdd = "NextChannel()"

            Case 6 'PreviousChannel()
                TextToAdd = "PreviousChannel()"

            Case 7 'EnableLaser()
                TextToAdd = "EnableLaser()"

            Case 8 'DisableLaser()
                TextToAdd = "DisableLaser()"

            Case 9 'StartAutoScan()
                TextToAdd = "StartAutoScan()"

            Case 10 'SetupAndFire(Wavelength, nm's to scan, step size(pm))
                TextToAdd = "SetupAndFire(" & TryParse_ChannelWavelengthFrequency(TLS_Parameter1_TextBox.Text) & ", " & TLS_Parameter2_TextBox.Text & ", " & TLS_Parameter3_TextBox.Text & ")"

            Case 11 'Wait(Milliseconds)
                TextToAdd = "Wait(" & TLS_Parameter1_TextBox.Text & ")"

            Case 12 'RunScript1()
                TextToAdd = "RunScript1()"

            Case 13 'RunSub1()
                TextToAdd = "RunSub1()"

            Case 14 'RunSub2()
                TextToAdd = "RunSub2()"

            Case 15 'RunSub3()
                TextToAdd = "RunSub3()"

        End Select

        'Check for Duplicates
        Dim AlreadyExists As Boolean = False
        ' The history keeps one copy of each exact command string, but the target box still gets
        ' the line every time. If no case matched, such as index -1, TextToAdd is empty, so an
        ' empty history entry and a blank script line are added.
        Dim test1 As String
        For Each test1 In TLS_CommandHistory_ListBox.Items
            If test1 = TextToAdd Then
                AlreadyExists = True
                Exit For
            End If
        Next

        If AlreadyExists = False Then
            'Add to History
            TLS_CommandHistory_ListBox.Items.Add(TextToAdd)
        End If

        'Add to Script
        AddToTextBox.Text = AddToTextBox.Text.Insert(AddToTextBox.Text.Length, TextToAdd & vbCrLf)
    End Sub

    ''' <summary>
    ''' The four add buttons share one builder and differ only in the box they append to.
    ''' </summary>
    Sub TLS_AddToScript_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_AddToScript_Button.Click
        AddToScriptOrSub(TLS_Script_TextBox)
    End Sub

    Sub TLS_AddToSub1_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_AddToSub1_Button.Click
        AddToScriptOrSub(TLS_Sub1_TextBox)
    End Sub

    Sub TLS_AddToSub2_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_AddToSub2_Button.Click
        AddToScriptOrSub(TLS_Sub2_TextBox)
    End Sub

    Sub TLS_AddToSub3_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_AddToSub3_Button.Click
        AddToScriptOrSub(TLS_Sub3_TextBox)
    End Sub

    ''' <summary>
    ''' A history click always appends to the main script, never to a sub box. Clicking the item
    ''' that is already selected does not raise this event, so repeating the same line needs another
    ''' selection in between.
    ''' </summary>
    Sub TLS_CommandHistory_ListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_CommandHistory_ListBox.SelectedIndexChanged
        Dim ItemText As String
        ItemText = CType(TLS_CommandHistory_ListBox.Items(TLS_CommandHistory_ListBox.SelectedIndex), String)

        'Add to Script
        TLS_Script_TextBox.Text = TLS_Script_TextBox.Text.Insert(TLS_Script_TextBox.Text.Length, ItemText & vbCrLf)
    End Sub

    Sub TLS_RunScript_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_RunScript_Button.Click
        ' The button caption holds the run state. "Run Script" starts a run, and "Stop" ends it.
        If TLS_RunScript_Button.Text = "Run Script" Then
            'run script
            TLS_Script_TextBox.ReadOnly = True
            TLS_Sub1_TextBox.ReadOnly = True
            TLS_Sub2_TextBox.ReadOnly = True
            TLS_Sub3_TextBox.ReadOnly = True
            ' The flag is cleared before the thread starts, so a Stop from an earlier run does not
            ' end the new one at once.
            ScriptInterruptFlag = False
            TLS_RunScript_Button.Text = "Stop"
            ' As in frmTLSVI, the connection thread is suspended while the script talks to the
            ' instrument, so that it does not take the K and D answers.
            ConnectionManagerThread.Suspend()
            RunScript(TLS_Script_TextBox)


        ElseIf TLS_RunScript_Button.Text = "Stop" Then
            TLS_Script_TextBox.ReadOnly = False
            TLS_Sub1_TextBox.ReadOnly = False
            TLS_Sub2_TextBox.ReadOnly = False
            TLS_Sub3_TextBox.ReadOnly = False
            ' The flag is set before Abort, so a thread that passes its next interrupt check exits
            ' by itself. The UI reset in RunScriptThreadMain is skipped on that path, which is why
            ' this branch restores the boxes and the caption here.
            ScriptInterruptFlag = True
            RunScriptThread.Abort()
            ConnectionManagerThread.Resume()
            TLS_RunScript_Button.Text = "Run Script"
        End If
    End Sub

    ''' <summary>
    ''' Called through Invoke from the script thread. EndOfLineIndex minus BeginningOfLineIndex
    ''' gives the selection length, so the first line of "A" &amp; vbCrLf &amp; "B" selects offset
    ''' 0, length 1.
    ''' </summary>
    Sub UpdateScriptTextHighlight(ByVal TextBoxToUpdate As Object, ByVal EndOfLineIndex As Integer, ByVal BeginningOfLineIndex As Integer)
        TextBoxToUpdate.DeselectAll()
        TextBoxToUpdate.Select(BeginningOfLineIndex, EndOfLineIndex - BeginningOfLineIndex)
        ' Focus makes the selection visible, since a TextBox hides its selection when it is not
        ' focused by default. DoEvents lets the highlight paint before the script thread goes on.
        TextBoxToUpdate.Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' TextBoxToRun arrives as an Object from Thread.Start. The text is copied once at the start,
    ''' and the boxes are read-only during a run, so the copy and the box length stay in step.
    ''' </summary>
    Sub RunScriptThreadMain(ByVal TextBoxToRun)
        Dim TextInTextBox As String = TextBoxToRun.Text

        Dim FindScript As Integer = 0
        Dim LastScript As Integer = 0
        ' Once TLS_ParseLine returns True, this flag stays True for the rest of the call, so the
        ' outer loop keeps restarting the script from its first line until the interrupt flag ends
        ' it.
        Dim EndOfScript As Boolean
        Do
            FindScript = 0
            LastScript = 0

            Do
                LastScript = FindScript

                ' For "A" & vbCrLf & "B", the first search finds 1, giving "A". The next starts at
                ' 3, finds nothing, so the end becomes length 4, giving "B".
                FindScript = TextInTextBox.IndexOf(vbCrLf, LastScript)
                If FindScript = -1 Then
                    ' With no line break left, the last line runs to the end of the text.
                    FindScript = TextBoxToRun.Text.Length
                End If

                ' LastScript and FindScript bound the line. They are also passed to the highlight
                ' as the beginning and end indices.
                Dim NextCommand As String = TextInTextBox.Substring(LastScript, FindScript - LastScript)

                'Set highlight to current script line
                Me.Invoke(New UpdateScriptTextHighlight_Delegate(AddressOf UpdateScriptTextHighlight), New Object() {TextBoxToRun, FindScript, LastScript})

                ' A True result leaves the line loop early and restarts the script from the top
                ' through the outer loop.
                If TLS_ParseLine(NextCommand, 1) Then
                    EndOfScript = True
                    Exit Do
                End If

                If FindScript = TextBoxToRun.Text.Length Then
                    Exit Do
                Else
                    ' Skips the two characters of vbCrLf so the next search starts on the
                    ' following line.
                    FindScript = FindScript + 2
                End If

                ' The interrupt is checked only between lines, so the current command always
                ' finishes. Exit Sub here skips the UI reset below.
                If ScriptInterruptFlag = True Then
                    Exit Sub
                End If
            Loop
        Loop While EndOfScript = True

        ' The read-only flags, the caption and the connection thread are restored only when the
        ' main script box was run. Other boxes run through here leave them alone.
        If TextBoxToRun.Equals(TLS_Script_TextBox) Then
            'Reset for next script
            ' On the window's thread: Mono's controls changed from the script thread corrupt its painting.
            Me.Invoke(New MethodInvoker(Sub()
                                            TLS_Script_TextBox.ReadOnly = False
                                            TLS_Sub1_TextBox.ReadOnly = False
                                            TLS_Sub2_TextBox.ReadOnly = False
                                            TLS_Sub3_TextBox.ReadOnly = False
                                            ' Resume throws if the thread is not suspended, so the
                                            ' state bit is tested before resuming.
                                            If (ConnectionManagerThread.ThreadState And Threading.ThreadState.Suspended) <> 0 Then ConnectionManagerThread.Resume()
                                            TLS_RunScript_Button.Text = "Run Script"
                                        End Sub))
        End If
    End Sub

    ''' <summary>
    ''' The thread is kept in RunScriptThread so the Stop branch can abort it.
    ''' </summary>
    Sub RunScript(ByVal TextBoxToRun As TextBox)


        RunScriptThread = New Threading.Thread(AddressOf RunScriptThreadMain)
        RunScriptThread.Priority = Threading.ThreadPriority.Normal
        ' As a background thread it does not keep the process alive when the form closes.
        RunScriptThread.IsBackground = True
        RunScriptThread.Start(TextBoxToRun)

    End Sub

    ''' <summary>
    ''' Bound to KeyPress despite its name, so the file is written on every keystroke, before that
    ''' key's character reaches the box. Text added by the buttons or the history list is not saved
    ''' by these handlers.
    ''' </summary>
    Sub TLS_Script_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TLS_Script_TextBox.KeyPress
        SaveScripts(LastScriptPath)
    End Sub

    Sub TLS_Sub1_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TLS_Sub1_TextBox.KeyPress
        SaveScripts(LastScriptPath)
    End Sub

    Sub TLS_Sub2_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TLS_Sub2_TextBox.KeyPress
        SaveScripts(LastScriptPath)
    End Sub

    Sub TLS_Sub3_TextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TLS_Sub3_TextBox.KeyPress
        SaveScripts(LastScriptPath)
    End Sub

    ''' <summary>
    ''' Writes the four boxes under the headers [script], [sub1], [sub2] and [sub3], the format
    ''' LoadScripts reads back.
    ''' </summary>
    Sub SaveScripts(ByVal filepath As String)

        ' If the old file cannot be deleted, nothing is written, and the file on disk is left
        ' unchanged.
        Try
            If IO.File.Exists(filepath) Then
                IO.File.Delete(filepath)
            End If
        Catch
            Exit Sub
        End Try

        Dim SW As IO.StreamWriter
        Dim WriteToFile As String = ""

        'Insert Script
        WriteToFile = WriteToFile.Insert(WriteToFile.Length, "[script]" & vbCrLf)

        Dim readline1 As String
        ' Lines splits the box text on line breaks. A box ending in vbCrLf yields an empty last
        ' element, which is written as a blank line.
        For Each readline1 In TLS_Script_TextBox.Lines
            WriteToFile = WriteToFile.Insert(WriteToFile.Length, readline1 & vbCrLf)
        Next

        ' The blank separator lines are dropped again by LoadScripts, which skips empty lines in
        ' the first three sections.
        WriteToFile = WriteToFile.Insert(WriteToFile.Length, vbCrLf)

        'Insert Sub1
        WriteToFile = WriteToFile.Insert(WriteToFile.Length, "[sub1]" & vbCrLf)

        Dim readline2 As String
        For Each readline2 In TLS_Sub1_TextBox.Lines
            WriteToFile = WriteToFile.Insert(WriteToFile.Length, readline2 & vbCrLf)
        Next

        WriteToFile = WriteToFile.Insert(WriteToFile.Length, vbCrLf)

        'Insert Sub2
        WriteToFile = WriteToFile.Insert(WriteToFile.Length, "[sub2]" & vbCrLf)

        Dim readline3 As String
        For Each readline3 In TLS_Sub2_TextBox.Lines
            WriteToFile = WriteToFile.Insert(WriteToFile.Length, readline3 & vbCrLf)
        Next

        WriteToFile = WriteToFile.Insert(WriteToFile.Length, vbCrLf)

        'Insert Sub3
        WriteToFile = WriteToFile.Insert(WriteToFile.Length, "[sub3]" & vbCrLf)

        Dim readline4 As String
        For Each readline4 In TLS_Sub3_TextBox.Lines
            WriteToFile = WriteToFile.Insert(WriteToFile.Length, readline4 & vbCrLf)
        Next

        'Output
        SW = New IO.StreamWriter(filepath, True)
        ' The writer opens in append mode, but the file was just deleted, so the file ends up
        ' holding only this text.
        SW.Write(WriteToFile)
        SW.Close()

    End Sub

    ''' <summary>
    ''' Replaces the text of all four boxes from a file in the format SaveScripts writes.
    ''' StreamReader throws if the file cannot be opened.
    ''' </summary>
    Sub LoadScripts(ByVal filepath As String)
        ' The headers must appear in the order [script], [sub1], [sub2], [sub3]. Anything before
        ' [script] is skipped. The end of the file also ends each loop, so the part before a
        ' missing header runs to the end of the file and the sections after it stay empty.
        Dim SR As New IO.StreamReader(filepath)

        ' Starting at "" rather than Nothing lets the first loop run its first read.
        Dim ReadLine As String = ""
        Dim Script As String = ""
        Dim Subb1 As String = ""
        Dim Subb2 As String = ""
        Dim Subb3 As String = ""

        'Get To [script]
        While ReadLine IsNot Nothing AndAlso ReadLine <> "[script]"
            ReadLine = SR.ReadLine
        End While

        'Get Script Text
        ReadLine = ""

        While ReadLine IsNot Nothing AndAlso ReadLine <> "[sub1]"
            ' Empty lines are dropped, and every kept line gets a vbCrLf, so "[script]", "A", "",
            ' "[sub1]" loads the script box as "A" & vbCrLf.
            If ReadLine <> "" Then
                Script = Script & ReadLine
                Script = Script & vbCrLf
            End If
            ReadLine = SR.ReadLine
        End While
        ' Each header ends its section's loop, and the next loop starts reading on the line after
        ' it.
        TLS_Script_TextBox.Text = Script

        'Get Sub1 Text
        ReadLine = ""
        While ReadLine IsNot Nothing AndAlso ReadLine <> "[sub2]"
            If ReadLine <> "" Then
                Subb1 = Subb1 & ReadLine
                Subb1 = Subb1 & vbCrLf
            End If
            ReadLine = SR.ReadLine
        End While
        TLS_Sub1_TextBox.Text = Subb1


        'Get Sub2 Text
        ReadLine = ""
        While ReadLine IsNot Nothing AndAlso ReadLine <> "[sub3]"
            If ReadLine <> "" Then
                Subb2 = Subb2 & ReadLine
                Subb2 = Subb2 & vbCrLf
            End If
            ReadLine = SR.ReadLine
        End While
        TLS_Sub2_TextBox.Text = Subb2

        'Get Sub3 Text
        Subb3 = SR.ReadToEnd
        ' Sub3 is taken whole with ReadToEnd, so its blank lines and trailing line break are kept,
        ' unlike the other three sections.
        TLS_Sub3_TextBox.Text = Subb3

        ' The reader is closed only when every step above succeeds.
        SR.Close()
    End Sub

#End Region

End Class
