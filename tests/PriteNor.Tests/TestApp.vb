Imports PriteNor

''' <summary>
''' A folder of test files, deleted afterwards; the tests run with it as the working directory,
''' where the program keeps FileListSave.xml.
''' </summary>
Public Class TestFolder
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "PriteNorTest_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
    End Sub

    Public Function Write(ByVal Name As String, ByVal Text As String) As String
        Dim FilePath As String = IO.Path.Combine(Path, Name)
        File.WriteAllText(FilePath, Text)
        Return FilePath
    End Function

    Public Function Write(ByVal Name As String, ByVal Data As Byte()) As String
        Dim FilePath As String = IO.Path.Combine(Path, Name)
        File.WriteAllBytes(FilePath, Data)
        Return FilePath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Path, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Starts the main window as My.Application does (its default instance), on a file directory.
''' </summary>
Public Module TestApp

    Public Function Start(ByVal FileDirectory As String) As frmMain
        Environment.CurrentDirectory = FileDirectory
        PriteNor.My.MySettings.Default.FileDirectory = FileDirectory
        PriteNor.My.MySettings.Default.FirstRun = False
        Dim Main As frmMain = PriteNor.My.MyProject.Forms.frmMain
        Main.Show()
        ' MainLoadTimer (1 s) finishes the start: settings, watcher, disk scan.
        WaitFor(Function() Main.FileSystemWatcher.Path = FileDirectory AndAlso Main.HDDMonitor IsNot Nothing AndAlso Not Main.HDDMonitor.IsAlive)
        Return Main
    End Function

    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 20) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        While Now < Until
            Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(1)
        End While
        Return Condition()
    End Function

    Public Sub Close(ByVal Main As frmMain)
        ' The program's connection thread ends with its process; here it is ended first, while the
        ' window still answers its Invokes (a suspended one ends once resumed).
        Dim Connection As Threading.Thread = Main.ConnectionManagerThread
        If Connection IsNot Nothing AndAlso Connection.IsAlive Then
            If (Connection.ThreadState And Threading.ThreadState.Suspended) <> 0 Then Connection.Resume()
            ' It is aborted while it waits: aborted inside Mono's SerialPort.Open, it leaves a stream
            ' whose finalizer closes fd 0, and the runner aborts at the next file it opens.
            WaitFor(Function() (Connection.ThreadState And Threading.ThreadState.WaitSleepJoin) <> 0, 5)
            Connection.Abort()
            WaitFor(Function() Not Connection.IsAlive, 10)
        End If
        ' A disconnect re-arms the scope check from the connection thread; Mono hands such a timer to
        ' the next window shown, where it would ask this window's question.
        Main.ScopeConnectionCheckTimer.Enabled = False
        ' The program ends with its window; here the watcher's inotify instance is given back.
        Main.FileSystemWatcher.EnableRaisingEvents = False
        Main.FileSystemWatcher.Dispose()
        Main.Close()
        Application.DoEvents()
        PriteNor.My.MyProject.Forms.frmMain = Nothing
    End Sub
End Module

''' <summary>
''' Answers the modal dialogs the program opens (under Mono they are forms in OpenForms), from a
''' timer that ticks inside their message loops: a message box is noted (title in Shown, text in
''' Messages) and answered Yes, else with its first button; a file dialog gets FileName typed and
''' Open/Save clicked (again after a complaint); any other modal form goes to Other. The last two
''' are posted, so that dialogs they open run outside the tick (Mono does not tick inside a tick).
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Public ReadOnly Messages As New List(Of String)
    Public FileName As String
    Public Other As Action(Of Form)
    Private ReadOnly Busy As New HashSet(Of Form)
    Private WithEvents Tick As New Timer With {.Interval = 100, .Enabled = True}

    Private Const Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
    Private Shared ReadOnly DialogForm As Type = GetType(CommonDialog).GetNestedType("DialogForm", Flags)

    Private Shared Function Field(ByVal Owner As Object, ByVal Type As Type, ByVal Name As String) As Object
        Return Type.GetField(Name, Flags).GetValue(Owner)
    End Function

    Private Sub Tick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tick.Tick
        For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToArray
            If Box.GetType.Name = "MessageBoxForm" Then
                Shown.Add(Box.Text)
                Messages.Add(CStr(Field(Box, Box.GetType, "msgbox_text")))
                Dim Buttons = CType(Field(Box, Box.GetType, "buttons"), Button()).Where(Function(b) b IsNot Nothing)
                Dim Answer As Button = If(Buttons.FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes), Buttons.First)
                Answer.PerformClick()
            ElseIf Box.Modal AndAlso Not Busy.Contains(Box) Then
                Dim File As FileDialog = If(DialogForm.IsInstanceOfType(Box), TryCast(Field(Box, DialogForm, "owner"), FileDialog), Nothing)
                Dim Act As Action = Nothing
                If File IsNot Nothing AndAlso FileName IsNot Nothing Then
                    Dim Typed As String = FileName
                    Act = Sub()
                              ' The thumbnails of a folder's images are made on a thread that holds their lock
                              ' while it waits on this window; Open stops that thread under the lock, and would
                              ' wait for it for good. It is stopped here first, at a tick where it does not hold the lock.
                              Dim View As Object = Field(File, GetType(FileDialog), "mwfFileView")
                              Dim Thumbs As Object = Field(View, View.GetType, "thumbCreator")
                              If Thumbs IsNot Nothing Then
                                  Dim Lock As Object = Field(Thumbs, Thumbs.GetType, "lockobject")
                                  If Not Threading.Monitor.TryEnter(Lock) Then Return
                                  View.GetType.GetMethod("StopThumbnailCreation", Flags).Invoke(View, Nothing)
                                  Threading.Monitor.Exit(Lock)
                              End If
                              CType(Field(File, GetType(FileDialog), "fileNameComboBox"), ComboBox).Text = Typed
                              CType(Field(File, GetType(FileDialog), "openSaveButton"), Button).PerformClick()
                          End Sub
                ElseIf Other IsNot Nothing Then
                    Dim Answer As Action(Of Form) = Other
                    Act = Sub() Answer(Box)
                End If
                If Act Is Nothing Then Continue For
                Busy.Add(Box)
                Threading.SynchronizationContext.Current.Post(Sub(State)
                                                                  Try
                                                                      Act()
                                                                  Finally
                                                                      Busy.Remove(Box)
                                                                  End Try
                                                              End Sub, Nothing)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Dispose()
    End Sub
End Class
