Imports System.Timers
Imports System.IO
Module M_Main
#Region " Variables "
    Private FilePath As String
    Private ReadOnly CMS As New ContextMenuStrip 'Context Menu Strip (right click menu)
    Private ReadOnly NI As New NotifyIcon 'Notify Icon (left to clock/down arrow on task bar)
    Private ReadOnly FSW As New FileSystemWatcher 'File System Watcher
    Private ReadOnly FBD As New FolderBrowserDialog 'Folder Browser Dialog
    Private ReadOnly MI_SaveGameFolder As New ToolStripMenuItem 'main item
    Private ReadOnly TB_SaveGameFolder As New ToolStripTextBox 'sub item
    Private WithEvents TMR As New Timer 'timer
#End Region

#Region " Subs "

    'subs which dispose all objects
#Region " Dispose Objects "
    Private Sub DisposeObjects()
        TMR.Dispose()
        FBD.Dispose()
        FSW.Dispose()
        NI.Dispose()
        CMS.Dispose()
    End Sub
#End Region

    'the main sub
#Region " Main "
    <STAThread()> _
    Public Sub Main()

        'initialize the sub items
        MI_SaveGameFolder.Text = "Save Game Folder"
        TB_SaveGameFolder.BorderStyle = BorderStyle.FixedSingle
        AddHandler TB_SaveGameFolder.DoubleClick, AddressOf TB_SaveGameFolder_DoubleClick
        AddHandler TB_SaveGameFolder.KeyDown, AddressOf TB_SaveGameFolder_KeyDown

        'add all items
        MI_SaveGameFolder.DropDownItems.Add(TB_SaveGameFolder) 'SaveGameFolder > SaveGameFolderTextBox
        CMS.Items.Add(MI_SaveGameFolder) 'SaveGameFolder
        CMS.Items.Add("Exit") 'Exit
        ' Index 1 is the Exit item because it is the second item added above.
        AddHandler CMS.Items(1).Click, AddressOf MI_Exit_Click

        'initialize the context menu strip and the notify icon
        With NI
            ' NotifyIcon tooltip text longer than 63 characters throws in .NET Framework.
            .Text = My.Application.Info.ProductName + String.Format(" {0}", My.Application.Info.Version)
            .ContextMenuStrip = CMS
            .Icon = My.Resources.LaraCroft
            .Visible = True
        End With

        'initialize the file system watcher
        With FSW
            ' Backups are written into this same folder, and only the autosave name matches the
            ' filter, so writing a backup never triggers another copy.
            .Filter = "Autosave.TRUSave"
            .NotifyFilter = NotifyFilters.FileName Or _
                            NotifyFilters.Size
            ' Events stay off until Path is set, and each branch below sets Path before enabling
            ' them.
            .EnableRaisingEvents = False
        End With
        AddHandler FSW.Changed, AddressOf FSW_Changed

        'initialize the timer
        TMR.Interval = 2500
        AddHandler TMR.Elapsed, AddressOf TMR_Elapsed

        'initialize the path
        'if the program can not find the directory specified by the user, look in the default folder,
        'otherwise ask the user to select it manually or exit
        If Not Directory.Exists(My.Settings.SaveGameFolder) Then

            'initialize the defaultPath
            Dim defaultPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Eidos\Tomb Raider - Underworld\"

            If Directory.Exists(defaultPath) Then

                My.Settings.SaveGameFolder = defaultPath
                My.Settings.Save()

                FSW.Path = defaultPath
                TB_SaveGameFolder.Text = defaultPath
                FSW.EnableRaisingEvents = True

            Else

                FBD.Description = "The program can not find the Tomb Raider Underworld save game folder. Please select it manually:"

                If FBD.ShowDialog() = DialogResult.OK Then

                    Dim newSGF As String = FBD.SelectedPath

                    My.Settings.SaveGameFolder = newSGF
                    My.Settings.Save()

                    FSW.Path = newSGF
                    TB_SaveGameFolder.Text = newSGF
                    FSW.EnableRaisingEvents = True

                Else
                    ' The dialog was cancelled, so this returns before Application.Run and the
                    ' program ends. Disposing removes the tray icon.
                    DisposeObjects()
                    Return
                End If

            End If

        Else
            FSW.Path = My.Settings.SaveGameFolder
            TB_SaveGameFolder.Text = My.Settings.SaveGameFolder
            FSW.EnableRaisingEvents = True
        End If

        'begin the application
        Application.Run()
    End Sub
#End Region

#Region " TB_SaveGameFolder KeyDown "
    Private Sub TB_SaveGameFolder_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        If e.KeyCode = Keys.Enter Then

            If Not String.IsNullOrEmpty(TB_SaveGameFolder.Text) Then
                If Directory.Exists(TB_SaveGameFolder.Text) Then

                    My.Settings.SaveGameFolder = TB_SaveGameFolder.Text
                    My.Settings.Save()

                    FSW.Path = My.Settings.SaveGameFolder
                    FSW.EnableRaisingEvents = True

                Else

                    MessageBox.Show("Directory not found!", "Directory Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    TB_SaveGameFolder.Text = My.Settings.SaveGameFolder

                End If
            Else
                ' An empty entry restores the saved folder instead of clearing the setting.
                TB_SaveGameFolder.Text = My.Settings.SaveGameFolder
            End If

        End If

    End Sub
#End Region

#Region " TB_SaveGameFolder DoubleClick "
    Private Sub TB_SaveGameFolder_DoubleClick()

        'show a message
        FBD.Description = "Please select the Tomb Raider Underworld save game folder:"

        If FBD.ShowDialog = DialogResult.OK Then

            Dim newSGF As String = FBD.SelectedPath

            'set the selected path as the textbox's text
            TB_SaveGameFolder.Text = newSGF

            'set the path
            My.Settings.SaveGameFolder = newSGF
            My.Settings.Save()

            'configure the file system watcher
            FSW.Path = newSGF
            FSW.EnableRaisingEvents = True
        End If

    End Sub
#End Region

#Region " MI_Exit Click "
    Private Sub MI_Exit_Click()
        ' The tray icon is disposed before exiting so it does not stay in the tray.
        DisposeObjects()
        Application.Exit()
    End Sub
#End Region

#Region " FSW Changed "
    Private Sub FSW_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs)

        'stop the timer before resuming it
        TMR.Stop()

        'get the path of the changed file
        FilePath = e.FullPath

        ' Stopping and restarting the timer resets its countdown, so a burst of change events
        ' produces one copy, 2.5 seconds after the last event.
        TMR.Start()
    End Sub
#End Region

#Region " TMR Elapsed "
    Private Sub TMR_Elapsed()

        'do the copy-create-new file stuff
        Try
            ' Stopped first because the timer would otherwise keep firing every 2.5 seconds and
            ' copy again without any new change.
            TMR.Stop()
            ' The backup number is SaveGameNo + 1, e.g. 4 gives "Save Game - 5.TRUSave". An
            ' existing file with that name is overwritten.
            File.Copy(FilePath, Path.Combine(My.Settings.SaveGameFolder, "Save Game - " & CStr(My.Settings.SaveGameNo + 1) & ".TRUSave"), True)
            ' The counter only advances after the copy succeeds, so after a failed copy the next
            ' attempt reuses the same number.
            My.Settings.SaveGameNo += 1
            My.Settings.Save()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#End Region

#End Region

End Module
