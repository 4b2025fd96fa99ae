' Jobs 1, 2, 3 and 6: the built program, started with mono in a folder of its own.
Public Class ProgramTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder with an empty
    ''' home, and no stored folder or counter from another test.
    ''' </summary>
    Private ReadOnly Dir As String = NewDir()
    Private ReadOnly GameFolder As String = Path.Combine(Dir, "home\Eidos\Tomb Raider - Underworld\")

    <Fact>
    Public Sub DefaultFolderIsWatchedAndEachAutosaveBackedUpOnce()
        Directory.CreateDirectory(GameFolder)
        Using p As New Started(Dir)
            Assert.True(BackedUp(GameFolder, 1))
            ' A burst of three writes about 300 ms apart must still give only backup 2.
            Assert.True(BackedUp(GameFolder, 2, times:=3))
            ' Leaves time for any extra copy from the burst to show as backup 3.
            Thread.Sleep(3000)
            Assert.False(File.Exists(Path.Combine(GameFolder, "Save Game - 3.TRUSave")))
        End Using
    End Sub

    <Fact>
    Public Sub FailedCopyShowsErrorAndKeepsNumber()
        Directory.CreateDirectory(GameFolder)
        Using p As New Started(Dir)
            Assert.True(IconShown())
            Dim autosave = Path.Combine(GameFolder, "Autosave.TRUSave")
            File.WriteAllText(autosave, "gone")
            Thread.Sleep(500)
            ' The autosave is gone before the program copies it, so the copy fails and shows the
            ' error box.
            File.Delete(autosave)
            Dim box = Window("^Error$")
            Assert.NotNull(box)
            ' OK sits at the middle of the box's width, 70 pixels below its top.
            Click(box(0) + box(2) \ 2, box(1) + 70) ' OK
            ' The failed copy used no number, so the next backup is still 1.
            Assert.True(BackedUp(GameFolder, 1))
        End Using
    End Sub

    <Fact>
    Public Sub StartDialogStoresChosenFolderOrEndsOnCancel()
        Dim home = Path.Combine(Dir, "home")
        Using p As New Started(Dir)
            Dim dialog = Window("Browse For Folder")
            Click(dialog(0) + 100, dialog(1) + 87) ' Personal, that is HOME
            Click(dialog(0) + 175, dialog(1) + 296) ' OK
            Assert.True(BackedUp(home, 1))
        End Using
        Using p As New Started(Dir) ' the stored folder and counter outlast a restart
            Assert.True(BackedUp(home, 2))
        End Using
        ' A new folder has no stored folder, so the start dialog shows again.
        Using p As New Started(NewDir())
            Dim dialog = Window("Browse For Folder")
            Click(dialog(0) + 267, dialog(1) + 296) ' Cancel
            Assert.True(p.Process.WaitForExit(20000))
        End Using
    End Sub

    <Fact>
    Public Sub TrayMenuExitEndsProgram()
        Directory.CreateDirectory(GameFolder)
        Using p As New Started(Dir)
            Assert.True(IconShown())
            Assert.True(ExitFromTray())
            Assert.True(p.Process.WaitForExit(20000))
        End Using
    End Sub
End Class
