Imports PriteNor

''' <summary>
''' The program's own start: My.Application's main form with its tabs and file tree.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Writes one file of each kind the tree lists. The asserts check that the tree has three
    ''' roots, OTDR, OSA and LTS, and that each file sits under its own root.
    ''' </summary>
    <Fact>
    Public Sub StartShowsTabsAndTreeListingTheFileDirectory()
        Using Dir As New TestFolder
            Dir.Write("a.TRC", "[TTI Trace File]" & vbCrLf)
            Dir.Write("b.osa", New String("x"c, 10))
            Dir.Write("c.lts", "<F1.0>" & vbCrLf)
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Assert.Equal(4, Main.Tab_Control.TabPages.Count)
                ' The tree may fill after the form is up. The test waits for the last root, LTS,
                ' to get a child before reading any of the roots.
                Assert.True(TestApp.WaitFor(Function() Main.TreeView1.Nodes(2).Nodes.Count > 0))
                Assert.Equal({"OTDR Files", "OSA Files", "LTS Files"}, Main.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
                Assert.Equal("a.TRC", Main.TreeView1.Nodes(0).Nodes(0).Text)
                Assert.Equal("b.osa", Main.TreeView1.Nodes(1).Nodes(0).Text)
                Assert.Equal("c.lts", Main.TreeView1.Nodes(2).Nodes(0).Text)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SettingsOnlyReadFromTheirDefaultsAreKeptBySave()
        ' Only reads the values; nothing is set. Save and Reload must then return exactly what was
        ' read, even when it came only from the defaults.
        Dim Settings As PriteNor.My.MySettings = PriteNor.My.MySettings.Default
        Dim Units As String = Settings.Units
        Dim Threshold As Double = Settings.PassFailThreshMacro
        Settings.Save()
        Settings.Reload()
        Assert.Equal(Units, Settings.Units)
        Assert.Equal(Threshold, Settings.PassFailThreshMacro)
    End Sub

End Class
