Option Strict On
Option Explicit On
Option Infer On
Imports System.IO.Ports
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
#Region " Data Overrides "
#Region " Toolstrip "
    ' TLS
    ' LTS
#End Region
#End Region
#Region " Initialization Code "
    ' Override WndProc to clean up dirty print dialog code
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The base form handles each message first, and DialogExtender sees every message after
        ' it.
        MyBase.WndProc(m)
        DialogExtender.WndProc(m)
    End Sub
    ''' <summary>
    ''' Handles the Form.OnLoad Event
    ''' </summary>
    ''' <param name="sender">The Object which needs Code to be executed</param>
    ''' <param name="e">The Event passed from the Control</param>
    Public Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Tab_Control.TabPages.Remove(Scope_Tab_Page)
        Me.Text = "WELSAVO Software Suite"
        DebugPasswordCounter = 0
        My.Application.SaveMySettingsOnExit = True 'Auto save User settings on Exit
        CheckForIllegalCrossThreadCalls = False 'When a thread is making changes to the GUI it will not conflict with itself
        ProgressBar1.Visible = False
        TSB_ConnectionStatus.Text = "Disconnected" '<- Autmated system for showing status 
        TSB_ConnectionStatus.ToolTipText = "Disconnected" & ControlChars.Cr & "Click to manually connect"
        ScopeConnectionCheckTimer.Enabled = True
        InitializeMenus() 'Intializes File and Edit toolstrip controls
        InitializeOTDRMap() 'Disposes of legacy OTDR Map and updates component 
        InitializeOTDRGraph() 'Does same thing for Graph. Empty method, unless issue arises
        InitializeOSAGraph()
        If My.Settings.AA = True Then
            OTDR_Graph.IsAntiAlias = True
            OTDR_Map.IsAntiAlias = True
            TSB_AntiAlias.CheckState = CheckState.Checked
        End If
        'Readies program for use at very start. Sets up a file directory in which all files to be downloaded will be sent to.
        If Not My.Settings.FirstRun Then 'Firstrun checks to see if the software files are being reconfigured
            Try 'Checks if file != exist
                If Not System.IO.Directory.Exists(My.Settings.FileDirectory) Then System.IO.Directory.CreateDirectory(My.Settings.FileDirectory)
            Catch ex As Exception
                ' if we cant create this then go back to default
                MessageBox.Show( _
"The previous file search directory does not exist and could not be created. This could be caused by using a removable drive that is no longer available. The file search directory has been defaulted to the ""My Documents\WELSAVO\Download"" folder.", _
                "Warning", _
                MessageBoxButtons.OK, MessageBoxIcon.Warning, _
                MessageBoxDefaultButton.Button1)

                ' The fallback path is the user's Documents folder plus "\WELSAVO\Download". It
                ' is saved at once so the next start uses it.
                My.Settings.FileDirectory = IO.Path.GetFullPath(My.Computer.FileSystem.SpecialDirectories.MyDocuments.ToString + "\WELSAVO\Download")
                If Not System.IO.Directory.Exists(My.Settings.FileDirectory) Then System.IO.Directory.CreateDirectory(My.Settings.FileDirectory)
                My.Settings.Save()
                UpdateFileList()
            End Try
            ' LoadTreeView is given a relative file name, so it resolves against the current
            ' working directory.
            LoadTreeView("FileListSave.xml")
            If TreeView1.Nodes.Count <> 3 Then 'If the treeview was not loaded with all three nodes, we update it.
                UpdateFileList()
            End If
            EventSensitivity = My.Settings.EventSense ' Sets the sensitivity of the next otdr trace
        Else ' Set default file directory
            My.Settings.FirstRun = False
            My.Settings.FileDirectory = IO.Path.GetFullPath(My.Computer.FileSystem.SpecialDirectories.MyDocuments.ToString + "\WELSAVO\Download") 'Sets default file directory if none found on previous start.
            If Not System.IO.Directory.Exists(My.Settings.FileDirectory) Then System.IO.Directory.CreateDirectory(My.Settings.FileDirectory)   'Checks if file != exist then creates it.
            My.Settings.Save()
            UpdateFileList() 'Updates all files on the treeview
        End If

        AllowExpandCollapseChange = True 'Updates Treeview control 
        ' Nodes 0 to 2 are indexed below, so the tree must have three roots by now. The count
        ' check after LoadTreeView covers the restore path. AllowExpandCollapseChange is True only
        ' for this one Expand and is False again straight after.
        TreeView1.Nodes(0).Expand()
        AllowExpandCollapseChange = False
        TreeView1.Refresh()
        TreeView1.ShowNodeToolTips = True
        TreeView1.Nodes(0).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(1).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(2).ToolTipText = My.Settings.FileDirectory
        MainLoadTimer.Start() 'Start timer event to delay program load time
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Runs only once once MainTimer has ticked
    ''' </summary>
    ''' <param name="sender">The Object which needs Code to be executed</param>
    ''' <param name="e">The Event passed from the Control</param>
    Public Sub AfterMainLoad_Handle(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainLoadTimer.Tick
        'Disables timer
        MainLoadTimer.Stop()
        ' The timer is disposed as well as stopped, so this handler runs once per start and the
        ' timer cannot be restarted.
        MainLoadTimer.Dispose()
        'Disables splashscreen
        SplashScreen.Close()
        Me.BringToFront()
        'Sets intial connection properties
        Connection.Connected = False
        Connection.PortName = "COM1"
        Connection.BaudRate = 115200

        'Enumerator that adds the addresses of the connected ports to the "ports"-variable
        PortNamesListSave = SerialPort.GetPortNames()

        'For the compiler to determine if the file "last_script.txt" exists,
        'and to initialise the string variable 'lastscriptpath' with that 
        'file if it exists.
        LastScriptPath = Application.StartupPath & "\last_script.txt"
        ' If last_script.txt does not exist in the startup folder, no script is loaded and nothing
        ' is reported.
        If System.IO.File.Exists(LastScriptPath) Then
            LoadScripts(LastScriptPath)
        End If
        'Sets datagridview 
        DataGridView1.Rows.Add(10000)
        DataGridView1.TopLeftHeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView1.TopLeftHeaderCell.Value = "File:"
        For Each drRow As DataGridViewRow In DataGridView1.Rows
            drRow.HeaderCell.Value = drRow.Index.ToString()
        Next

        ' Units is compared to two different strings, so at most one of these conversions runs.
        ' Any other value keeps the graph's starting units.
        If My.Settings.Units = "Kf" Then
            'Sets units to Feet if such is set in configuration
            OTDR_ToolBarClick_UnitKF(0, New System.EventArgs())
        End If
        If My.Settings.Units = "Mi" Then
            'Sets units to Miles if such is set in configuration
            OTDR_ToolBarClick_UnitMI(0, New System.EventArgs())
        End If

        ' Load sets FirstRun to False on the first-run path, so this check normally runs on every
        ' start. If the folder cannot be created, FirstRun goes back to True, and the next Load
        ' rebuilds the default folder and file list.
        If Not My.Settings.FirstRun Then
            Try
                If Not System.IO.Directory.Exists(My.Settings.FileDirectory) Then System.IO.Directory.CreateDirectory(My.Settings.FileDirectory)
            Catch ex As Exception
                ' if we cant create this then go back to default
                MessageBox.Show( _
"The previous file search directory does not exist and could not be created. This could be caused by using a removable drive that is no longer available. The file search directory has been defaulted to the ""My Documents\WELSAVO\Download"" folder.", _
"Warning", _
MessageBoxButtons.OK, MessageBoxIcon.Warning, _
MessageBoxDefaultButton.Button1)

                My.Settings.FileDirectory = IO.Path.GetFullPath(My.Computer.FileSystem.SpecialDirectories.MyDocuments.ToString + "\WELSAVO\Download")
                My.Settings.FirstRun = True

            End Try
        End If
        ' The watcher starts only after the folder check above. It includes subfolders and has a
        ' 65536-byte (64 KB) buffer, which holds more change notices when many files arrive at
        ' once.
        FileSystemWatcher.Path = My.Settings.FileDirectory
        FileSystemWatcher.EnableRaisingEvents = True
        FileSystemWatcher.InternalBufferSize = 65536
        FileSystemWatcher.IncludeSubdirectories = True

        HDDMonitor_Start()

        ResizeApplication()
    End Sub

    ''' <summary>
    ''' Handles the FormClosing Event
    ''' </summary>
    ''' <param name="sender">The Object which gets checked if OK</param>
    ''' <param name="e">The Event passed from the Control</param>
    Public Sub frmMain_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

        ' Settings are saved first so they persist even if closing the thread or port fails.
        My.Settings.Save()
        'Closes the serial port and destroys the instance
        If ConnectionManagerThread IsNot Nothing Then
            ' The connection thread is stopped before the serial port below is closed.
            If ConnectionManagerThread.IsAlive Then ConnectionManagerThread.Abort()
        End If

        ' The port is only touched when both SerialPort1 and SafeBaseStream are set. Either way,
        ' both references are cleared afterwards.
        If SerialPort1 Is Nothing = False And SafeBaseStream Is Nothing = False Then
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            Else
                ' This keeps the runtime from running SafeBaseStream's finalizer later.
                GC.SuppressFinalize(SafeBaseStream)
            End If
            SerialPort1 = Nothing
            SafeBaseStream = Nothing
        End If

    End Sub
#End Region

End Class
'End form class
