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
