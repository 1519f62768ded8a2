' Keeps a list box in step with the serial port names the system reports, refreshing when the form
' loads and on every timer tick, and closes with OK or Cancel as its dialog result.
' RefreshPortList first removes listed names that are no longer reported, then appends newly
' reported ones. Entries that are still present keep their positions, so a user's place in the
' list is not disturbed by a refresh.
Imports System.IO.Ports

Public Class frmEnterCOMPort

    Private Sub frmEnterCOMPort_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RefreshPortList()
        ' The timer starts only after the first refresh, so the list is filled at once rather than
        ' after the first timer interval.
        Timer_RefreshPorts.Enabled = True
    End Sub

    Private Sub Timer_RefreshPorts_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_RefreshPorts.Tick
        RefreshPortList()
    End Sub

    Private Sub RefreshPortList()
        Dim SelectedPortsFromBeforeRefresh(0) As String
        Dim PortNameFromBeforeRefresh As String
        Dim CurrentPortList As String() = System.IO.Ports.SerialPort.GetPortNames
        Array.Resize(SelectedPortsFromBeforeRefresh, 0) 'Set the size to zero, effectively clearing the array. 
        For Each PortNameFromBeforeRefresh In Me.ListBox1.Items 'Store the ports currently in the list
            Array.Resize(SelectedPortsFromBeforeRefresh, SelectedPortsFromBeforeRefresh.Length + 1)
            SelectedPortsFromBeforeRefresh(SelectedPortsFromBeforeRefresh.Length - 1) = PortNameFromBeforeRefresh
        Next

        'Remove existing but now deleted port numbers
        If Me.ListBox1.Items.Count > 0 Then ' this if is not necessary, but keeps the for loop from executing ( 0 to -1 ) if nothing is in the list box
            ' Walks backward so that RemoveAt shifts only entries already checked; a forward loop
            ' would skip the item after each removal.
            For ExistingPortIndex As Integer = Me.ListBox1.Items.Count - 1 To 0 Step -1
                Dim ExistingPortStillExists As Boolean = False
                For Each CurrentPort As String In CurrentPortList
                    If Me.ListBox1.Items(ExistingPortIndex).Equals(CurrentPort) Then
                        ExistingPortStillExists = True
                        Exit For
                    End If
                Next
                If ExistingPortStillExists = False Then
                    Me.ListBox1.Items.RemoveAt(ExistingPortIndex)
                End If
            Next
        End If

        'Add new port numbers
        For Each CurrentPort As String In CurrentPortList
            Dim CurrentPortWasAlreadyInTheListBox As Boolean = False
            ' String equality decides membership, so a name reported twice in one scan is added
            ' only once.
            For Each ExistingPort As String In Me.ListBox1.Items
                If ExistingPort = CurrentPort Then
                    CurrentPortWasAlreadyInTheListBox = True
                    Exit For
                End If
            Next
            If CurrentPortWasAlreadyInTheListBox = False Then
                ' New ports go to the end of the list instead of being sorted in among existing
                ' entries.
                Me.ListBox1.Items.Add(CurrentPort)
            End If
        Next

    End Sub


    Private Sub Button_Continue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Continue.Click
        ' Setting DialogResult before Close makes ShowDialog return OK to the code that opened
        ' this form.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
