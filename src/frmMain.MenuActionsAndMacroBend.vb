' Menu and toolbar actions of the main form: batch printing of files chosen in the file tree,
' saving, loading and clearing TLS scripts, help windows, single-report printing and preview, and
' macro bend analysis of two loaded traces. Batch printing fills the shared BatchPrintNodeList and
' PrintPageImages fields, unloads the chosen files from the graph, then hides the graph views and
' disables the form while clsPrintOTDRBatch prints. Macro bend analysis checks that the two loaded
' traces can be compared, hands SOR pairs to MacroBendAnalysis_Telcordia, and otherwise matches
' events of the two traces by sample index. Matches whose loss is higher on the longer wavelength
' are added to the primary event table as "Macro" entries, which is then saved and read back.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Print Siders"

    ''' <summary>
    ''' Builds a sorted list of the selected tree nodes that are real files and prints them as one
    ''' job. Nothing is printed if no selected node names an existing file.
    ''' </summary>
    Public Sub Menu_File_PrintBatch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_File_PrintBatch.Click

        ' Catches an empty selection before any list or print object is created.
        If Me.TreeView1.SelectedNodes.Count = 0 Then
            MessageBox.Show("No files are selected. In order to perform a batch print at least one file must be selected in the file list." & vbCrLf & vbCrLf & _
                            "To select multiple files in the file list simply hold the control key while clicking each file.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The list is keyed by node name, which holds the file path, and ordered by PrintSorter,
        ' so pages come out in that order rather than in the order of selection. SortedList.Add
        ' throws if the same key is added twice.
        Dim PSorter As New PrintSorter
        BatchPrintNodeList = New SortedList(PSorter)
        BatchPrintNodeList.Clear()

        'Add selected nodes to BatchPrintNodeList and sort
        For Each Node As Windows.Forms.TreeNode In Me.TreeView1.SelectedNodes
            ' Directories fail File.Exists, so folders picked up by a shift-range selection are
            ' dropped here.
            If File.Exists(Node.Name) = True Then
                BatchPrintNodeList.Add(Node.Name, Node)
            End If
        Next

        ' Reached when the selection held only folders or paths that no longer exist.
        If BatchPrintNodeList.Count = 0 Then
            MessageBox.Show("No files are selected. In order to perform a batch print at least one file must be selected in the file list." & vbCrLf & vbCrLf & _
                            "To select multiple files in the file list simply hold the control key while clicking each file." & vbCrLf & vbCrLf & _
                            "You can also select a file, hold the shift key, and then select a second file to select all files between the first and second selections (it is okay if folders are also selected when using this method, they will be ignored).", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' PrintPageImages is shared state that is created once and emptied at the start of each
        ' batch, so no images from an earlier batch reach this one.
        If PrintPageImages Is Nothing Then
            PrintPageImages = New List(Of Bitmap)
        Else
            PrintPageImages.Clear()
        End If

        ' This document is shown in the print dialog only so that it collects the user's printer
        ' and controller choices; it is not the one that prints.
        Dim FirstPrint As New clsPrintOTDRBatch
        Me.PrintDialog1.Document = FirstPrint.PrintDocument

        Dim result As Object = 1

        If Me.PrintDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Loaded copies of the files to print are unloaded first: each page loads its file by a
            ' double-click, which would unload a loaded one.
            For Each Node As Windows.Forms.TreeNode In BatchPrintNodeList.Values
                For Each LoadedTrace As TraceFile In Me.LoadedTraces
                    If Node.Name = LoadedTrace.Node.Name Then
                        UnloadTraceFromGraph(LoadedTrace)
                    End If
                Next
            Next

            ' The form is disabled and the graph, schematic, lists and images are hidden while the
            ' batch prints. The Finally block brings them back even if printing throws.
            Me.Enabled = False

            Me.OTDR_Graph.Visible = False
            Me.PictureBox_Schematic.Visible = False
            Me.EventList.Visible = False
            Me.PreviewImage.Visible = False
            Me.ScopeImage.Visible = False
            Me.LinkList.Visible = False

            Try

            ' A fresh clsPrintOTDRBatch does the printing, and it takes the settings the dialog
            ' wrote into FirstPrint's document.
            Dim Firstthreadprint As New clsPrintOTDRBatch
            Me.PrintDialog1.Document = Firstthreadprint.PrintDocument

            Me.PrintDialog1.Document.PrintController = FirstPrint.PrintDocument.PrintController
            Me.PrintDialog1.Document.PrinterSettings = FirstPrint.PrintDocument.PrinterSettings

            ' Print runs on the UI thread and returns only once every page has been produced,
            ' after which the Finally block restores the form.
            Me.PrintDialog1.Document.Print()

            Finally
            Me.LinkList.Visible = True
            Me.ScopeImage.Visible = True
            Me.PreviewImage.Visible = True
            Me.EventList.Visible = True
            Me.PictureBox_Schematic.Visible = True
            Me.OTDR_Graph.Visible = True

            Me.Enabled = True
            End Try
        End If
    End Sub

#End Region

#Region "TLS"

    ''' <summary>
    ''' Asks for a .tls path that starts in the saved file directory and passes it to SaveScripts. A
    ''' cancelled dialog changes nothing.
    ''' </summary>
    Public Sub TLS_SaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_File_SaveScript.Click, TSB_TLS_SaveAsButton.Click

        Me.SaveFileDialog1.DefaultExt = ".tls"
        Me.SaveFileDialog1.Filter = "TLS Script File|*.tls"
        Me.SaveFileDialog1.InitialDirectory = My.Settings.FileDirectory
        If Me.SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            SaveScripts(Me.SaveFileDialog1.FileName)
        Else : Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Same dialog setup as saving, but the chosen file goes to LoadScripts.
    ''' </summary>
    Public Sub TLS_Load_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_File_LoadScript.Click, TSB_TLS_LoadButton.Click

        Me.OpenFileDialog1.DefaultExt = ".tls"
        Me.OpenFileDialog1.Filter = "TLS Script File|*.tls"
        Me.OpenFileDialog1.InitialDirectory = My.Settings.FileDirectory
        If Me.OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            LoadScripts(Me.OpenFileDialog1.FileName)
        Else : Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Empties the main script box and all three sub-script boxes, but only after the user confirms
    ''' with Yes.
    ''' </summary>
    Public Sub TLS_Clear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_File_ClearScript.Click, TSB_TLS_ClearButton.Click

        If MessageBox.Show("Are you sure you want to clear the current script? Any unsaved changes will be lost.", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
            Me.TLS_Script_TextBox.Clear()
            Me.TLS_Sub1_TextBox.Clear()
            Me.TLS_Sub2_TextBox.Clear()
            Me.TLS_Sub3_TextBox.Clear()
        End If
    End Sub

#End Region


#Region "Menu Buttons"

    Public Sub Menu_File_Exit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_File_Exit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Compares two loaded traces of different wavelengths and marks events whose splice loss
    ''' exceeds the macro pass/fail threshold on the longer wavelength. If the primary trace already
    ''' has macro entries, this only offers to remove them.
    ''' </summary>
    Public Sub Menu_Features_MacroBend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Features_MacroBend.Click

        ' The threshold is read once per run, and a loss or loss difference must be strictly
        ' greater than it to count.
        Dim PassFailMacro As Double = My.Settings.PassFailThreshMacro

        If Me.PrimaryTrace Is Nothing Then
            MessageBox.Show("No traces are loaded. Please load the two traces to compare to the graph before using macro bend analysis", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Exactly two traces must be loaded; zero is caught above through PrimaryTrace.
        If Me.LoadedTraces.Count = 1 Then
            MessageBox.Show("Only one trace is loaded. Please load the two traces to compare to the graph before using macro bend analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If Me.LoadedTraces.Count > 2 Then
            MessageBox.Show("More than two traces are loaded. Please load only the two traces to compare to the graph before using macro bend analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' LoadedTraces is a one-based Collection. If the second item has the same file path as
        ' PrimaryTrace the two are swapped, so PrimaryTraceFile always names the trace that
        ' PrimaryTrace points to.
        Dim PrimaryTraceFile As TraceFile = LoadedTraces.Item(1)
        Dim SecondaryTrace As TraceFile = LoadedTraces.Item(2)

        If SecondaryTrace.FilePath = Me.PrimaryTrace.FilePath Then
            Dim temp As TraceFile = SecondaryTrace
            SecondaryTrace = PrimaryTraceFile
            PrimaryTraceFile = temp
        End If

        ' The traces must share range and pulse width but must differ in wavelength, which is
        ' checked next.
        If PrimaryTraceFile.Range <> SecondaryTrace.Range Then
            MessageBox.Show("The loaded traces do not have the same range. Only traces of the same range can be compared for macro bend analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If PrimaryTraceFile.PulseWidth <> SecondaryTrace.PulseWidth Then
            MessageBox.Show("The loaded traces do not have the same pulse width. Only traces of the same pulse width can be compared for macro bend analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If PrimaryTraceFile.Wavelength = SecondaryTrace.Wavelength Then
            MessageBox.Show("The loaded traces have the same wavelength. Macro bend analysis cannot be performed on traces of the same wavelength.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'If files are telcordia, use specific macro bend analysis
        If PrimaryTraceFile.Node.Name.ToUpper.EndsWith("SOR") Then
            ' An SOR primary paired with an SOR secondary goes to MacroBendAnalysis_Telcordia and
            ' nothing below runs; pairing it with any other format is refused.
            If SecondaryTrace.Node.Name.ToUpper.EndsWith("SOR") Then
                MacroBendAnalysis_Telcordia()
                Exit Sub
            Else
                MessageBox.Show("Cannot mix Telcordia SOR files and TRC files. Please load two traces of the same format to compare to the graph before using macro bend analysis.", _
                                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        ' For TRC traces the primary must carry the longer wavelength. For example, a 1550 primary
        ' with a 1310 secondary passes, and the reverse is refused.
        If SecondaryTrace.Wavelength > PrimaryTraceFile.Wavelength Then
            MessageBox.Show("The primary trace must have a longer wavelength than the secondary trace for macro bend analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' New macro entries are gathered here and inserted only after every primary event has been
        ' checked, so the primary table is not changed while it is being looped over.
        Dim MacroCollection As New Collection
        Dim ExistingMacroBends As Boolean = False

        'Check to see if there are exiting macros, and ask if the user wants to delete them from the primary file's event table
        For Each TableEntry As EventTableEntry In Me.PrimaryTrace.EventTable
            If TableEntry.Label_Type = "Macro" Then
                ExistingMacroBends = True
                Exit For
            End If
        Next

        ' Existing macro data leads to one of two outcomes: on Yes it is removed, and on No
        ' nothing happens. Either way the method exits without a new analysis, so removing and
        ' then analysing again takes two runs.
        If ExistingMacroBends = True Then
            If MessageBox.Show("The primary trace already has macro bend data. Would you like to remove this data?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then

                ' The table is rebuilt from every entry except the "Macro" ones, keeping their
                ' order.
                Dim NewEventTable As New Collection

                For Each TableEntry As EventTableEntry In Me.PrimaryTrace.EventTable
                    If TableEntry.Label_Type <> "Macro" Then
                        NewEventTable.Add(TableEntry)
                    End If
                Next

                ' As when macros are added, the first link-table entry is appended before saving.
                If Me.PrimaryTrace.LinkTable.Count > 0 Then
                    NewEventTable.Add(Me.PrimaryTrace.LinkTable.Item(1))
                End If

                ' The filtered table is saved, read back through GetEventsFromFile, and the
                ' schematic is redrawn to match.
                Me.PrimaryTrace.EventTable = NewEventTable

                SaveEventTable()
                GetEventsFromFile()
                UpdateSchematicImage()

                DeletingEvents = False

                Me.OTDR_Graph.Refresh()

                Exit Sub
            Else : Exit Sub
            End If
        End If

        'Make sure the secondary file has all of its events discovered.
        SecondaryTrace.EventTable.Clear()

        ' The secondary table was emptied just above and is refilled here, so the comparison uses
        ' a freshly detected event list.
        GetSecondaryEventsFromFile(SecondaryTrace)

        Dim HasEvent As Boolean = False

        'Look for macro bend events
        For Each PrimaryTableEntry As EventTableEntry In Me.PrimaryTrace.EventTable

            For Each SecondaryTableEntry As EventTableEntry In SecondaryTrace.EventTable
                ' The secondary index must lie strictly within 4 points of the primary index. For
                ' example, primary index 1000 matches secondary indexes 997 to 1003. Every
                ' secondary entry in that window is compared on its own, so one primary event can
                ' produce more than one macro.
                If SecondaryTableEntry.Index > (PrimaryTableEntry.Index - 4) And SecondaryTableEntry.Index < (PrimaryTableEntry.Index + 4) Then
                    HasEvent = True

                    ' Everything but digits, commas, periods and carets is stripped before
                    ' parsing. Units and any minus sign are dropped, so magnitudes are compared:
                    ' "-0.35 dB" becomes 0.35. A label left with no digits, such as
                    ' "N/A", counts as 0.
                    Dim PrimarySpliceLoss As Double = Double.Parse("0" & Regex.Replace(PrimaryTableEntry.Label_Splice, "[^0-9,^.]", ""))
                    Dim SecondarySpliceLoss As Double = Double.Parse("0" & Regex.Replace(SecondaryTableEntry.Label_Splice, "[^0-9,^.]", ""))

                    'If the loss is higher on the longer wavelength, that's a macrobend.
                    If PrimarySpliceLoss > SecondarySpliceLoss Then
                        ' Worked example: a primary loss of 0.5 and a secondary loss of 0.25 give
                        ' a difference of 0.25. That becomes a macro when the threshold is below
                        ' 0.25, and it is labelled "+0.25".
                        Dim SpliceLossDiff As Double = PrimarySpliceLoss - SecondarySpliceLoss

                        ' "End" events never become macros, however large their loss.
                        If SpliceLossDiff > PassFailMacro And PrimaryTableEntry.Label_Type <> "End" Then
                            ' The macro copies the primary event's position, type, pass flags and
                            ' loss values. Its labels are blank except distance and the loss
                            ' difference.
                            Dim NewMacro As New EventTableEntry
                            NewMacro.DbPerKmLoss = PrimaryTableEntry.DbPerKmLoss
                            NewMacro.Distance = PrimaryTableEntry.Distance
                            NewMacro.EventType = PrimaryTableEntry.EventType
                            NewMacro.Index = PrimaryTableEntry.Index
                            NewMacro.Label_DbPerKm = ""
                            NewMacro.Label_Distance = PrimaryTableEntry.Label_Distance
                            NewMacro.Label_Pass = ""
                            NewMacro.Label_Splice = "+" & SpliceLossDiff.ToString
                            NewMacro.Label_TwoPoint = ""
                            NewMacro.Label_Type = "Macro"
                            NewMacro.Pass = PrimaryTableEntry.Pass
                            NewMacro.Pass_DbPerKm = PrimaryTableEntry.Pass_DbPerKm
                            NewMacro.Pass_ORL = PrimaryTableEntry.Pass_ORL
                            NewMacro.Pass_Splice = PrimaryTableEntry.Pass_Splice
                            NewMacro.Pass_TwoPoint = PrimaryTableEntry.Pass_TwoPoint
                            NewMacro.SpliceLoss = PrimaryTableEntry.SpliceLoss
                            NewMacro.TwoPointLoss = PrimaryTableEntry.TwoPointLoss
                            MacroCollection.Add(NewMacro)
                        End If
                    End If
                End If
            Next

            'If there is no event on the secondary, but there is on the primary
            If HasEvent = False Then
                Dim SpliceLoss As Double = Double.Parse("0" & Regex.Replace(PrimaryTableEntry.Label_Splice, "[^0-9,^.]", ""))

                If SpliceLoss > PassFailMacro And PrimaryTableEntry.Label_Type <> "End" Then
                    Dim NewMacro As New EventTableEntry
                    NewMacro.DbPerKmLoss = PrimaryTableEntry.DbPerKmLoss
                    NewMacro.Distance = PrimaryTableEntry.Distance
                    NewMacro.EventType = PrimaryTableEntry.EventType
                    NewMacro.Index = PrimaryTableEntry.Index
                    NewMacro.Label_DbPerKm = ""
                    NewMacro.Label_Distance = PrimaryTableEntry.Label_Distance
                    NewMacro.Label_Pass = ""
                    ' Here the label is the primary's original splice text with "+" in front, for
                    ' example "0.35" becomes "+0.35", not the parsed number.
                    NewMacro.Label_Splice = "+" & PrimaryTableEntry.Label_Splice
                    NewMacro.Label_TwoPoint = ""
                    NewMacro.Label_Type = "Macro"
                    NewMacro.Pass = PrimaryTableEntry.Pass
                    NewMacro.Pass_DbPerKm = PrimaryTableEntry.Pass_DbPerKm
                    NewMacro.Pass_ORL = PrimaryTableEntry.Pass_ORL
                    NewMacro.Pass_Splice = PrimaryTableEntry.Pass_Splice
                    NewMacro.Pass_TwoPoint = PrimaryTableEntry.Pass_TwoPoint
                    NewMacro.SpliceLoss = PrimaryTableEntry.SpliceLoss
                    NewMacro.TwoPointLoss = PrimaryTableEntry.TwoPointLoss
                    MacroCollection.Add(NewMacro)
                End If
            End If

            ' Reset so that the next primary event starts with no match.
            HasEvent = False
        Next

        If MacroCollection.Count > 0 Then
            ' CurrentEventTable is the same Collection object as PrimaryTrace.EventTable, so each
            ' insert below shifts later items by one. Leaving the inner loop right after the
            ' insert keeps the shifted indexes from being revisited.
            Dim CurrentEventTable As Collection = Me.PrimaryTrace.EventTable

            For Each NewMacroBend As EventTableEntry In MacroCollection
                ' Each macro goes in before the first entry with the same distance label. Its
                ' source event is always in this table with that label, so a place is always
                ' found, and the macro sits just ahead of the event it was copied from.
                For i As Integer = 1 To CurrentEventTable.Count
                    If CurrentEventTable.Item(i).Label_Distance = NewMacroBend.Label_Distance Then
                        Me.PrimaryTrace.EventTable.Add(NewMacroBend, Before:=i)
                        Exit For
                    End If
                Next
            Next

            ' The first link-table entry is appended to the event table before saving, in the same
            ' way as on the removal path.
            If Me.PrimaryTrace.LinkTable.Count > 0 Then
                Me.PrimaryTrace.EventTable.Add(Me.PrimaryTrace.LinkTable.Item(1))
            End If

            ' The table with the macros inserted is saved, then read back from the file to replace
            ' what is in memory.
            SaveEventTable()
            GetEventsFromFile()

            DeletingEvents = False

            Me.OTDR_Graph.Refresh()

            ' The count shown is the number of macros created, including any duplicates from
            ' several nearby secondary events.
            MessageBox.Show("Found " + MacroCollection.Count.ToString + " macro bend(s)" _
                            & vbCrLf + vbCrLf + "They have been added to the event table.", "Results", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("No macro bends found", "Results", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Toggles the help window. The menu text always names the action the next click will take, and
    ''' Activate returns focus to the main form after the window opens.
    ''' </summary>
    Public Sub Menu_Help_Tutorial_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Help_Tutorial.Click
        If My.Forms.frmTutorialWindow.Visible Then
            Me.Menu_Help_Tutorial.Text = "Show Dynamic Help Window"
            My.Forms.frmTutorialWindow.Close()
        Else
            Me.Menu_Help_Tutorial.Text = "Hide Dynamic Help Window"
            My.Forms.frmTutorialWindow.Show()
            Me.Activate()
        End If
    End Sub

    Public Sub Menu_Help_Upload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Help_Upload.Click
        ' Opens the upload window without a modal wait, so the main form stays usable.
        My.Forms._7000A_HelpUploadUi.Show()
    End Sub

    Public Sub Menu_Help_LoadResourceFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Help_LoadResourceFiles.Click
        ' The connection thread is suspended, and messages are pumped until the suspend request
        ' has taken effect. The window is modal, so the thread resumes when it closes and does
        ' not take the instrument's answers during the upload; the next open gets a new window.
        ConnectionManagerThread.Suspend()
        ' Suspend only requests a suspension. Pumping messages here keeps the UI responsive until
        ' the thread's state leaves SuspendRequested.
        While ConnectionManagerThread.ThreadState = System.Threading.ThreadState.SuspendRequested
            My.Application.DoEvents()
        End While
        My.Forms.UploadResourcesUI.ShowDialog()
        My.Forms.UploadResourcesUI.Dispose()
        ConnectionManagerThread.Resume()
    End Sub

    Public Sub Menu_Help_7000AFirmwareUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Help_7000AFirmwareUpdate.Click
        My.Forms._7000A_FirmwareUpgradeUI.Show()
    End Sub

    Public Sub Menu_Help_About_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Help_About.Click
        ' Shows the assembly version from the application info.
        MessageBox.Show("Version: " + My.Application.Info.Version.ToString, "About", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "OTDR Print"

    ''' <summary>
    ''' Prints a report of the traces on the graph through clsPrintOTDRNew, after the print dialog,
    ''' and only when the user clicks OK. At least one trace must be loaded.
    ''' </summary>
    Public Sub OTDR_Print(Optional ByVal DifferentSettings As Boolean = False, Optional ByVal PrintSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        If LoadedTraces.Count = 0 Then
            MessageBox.Show("There are no traces loaded to the graph. At least one trace must be loaded to the graph to print a report.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim NewPrint As New clsPrintOTDRNew
        Me.PrintDialog1.Document = NewPrint.PrintDocument

        If Me.PrintDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.PrintDialog1.Document.Print()
        End If
    End Sub

    ''' <summary>
    ''' Builds a new report document for each preview, shows it modally, and disposes of it once the
    ''' preview window closes. At least one trace must be loaded.
    ''' </summary>
    Public Sub OTDR_PrintPreview()
        If LoadedTraces.Count = 0 Then
            MessageBox.Show("There are no traces loaded to the graph. At least one trace must be loaded to the graph to print a report.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim NewPrint As New clsPrintOTDRNew
        Me.PrintPreviewDialog1.Document = NewPrint.PrintDocument
        Me.PrintPreviewDialog1.ShowDialog()
        NewPrint.PrintDocument.Dispose()
    End Sub

#End Region

End Class
