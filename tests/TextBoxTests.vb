' Jobs 4 and 5: the program's own Main, run once in this process on an STA thread. Mono's ToolStrip never
' hands Enter or a double-click to the text box, so the tests raise its own KeyDown and DoubleClick on
' Main's thread, as Windows Forms does on Windows.
Public Class RunningMain
    Implements IDisposable
    Private ReadOnly Main As Type = Type.GetType("TombRaider8AutoSaver.M_Main, TombRaider8AutoSaver")
    Public ReadOnly Settings As Object = Type.GetType("TombRaider8AutoSaver.My.MySettings, TombRaider8AutoSaver").GetProperty("Default").GetValue(Nothing)
    Public ReadOnly TextBox As ToolStripTextBox = CType(Field("TB_SaveGameFolder"), ToolStripTextBox)
    Private OnMain As Control ' runs what it is handed on Main's thread, where its window is made
    Private ReadOnly Runner As New Thread(
        Sub()
            OnMain = New Control()
            Dim made = OnMain.Handle
            Main.GetMethod("Main").Invoke(Nothing, Nothing)
        End Sub)

    Public Sub New()
        Settings.SaveGameFolder = NewDir() ' else a folder stored by an earlier run, or the start dialog
        Runner.SetApartmentState(ApartmentState.STA)
        Runner.IsBackground = True ' under Mono, Main's message loop here goes on after Exit
        Runner.Start()
        Assert.True(IconShown())
    End Sub

    Public Function Field(name As String) As Object
        Return Main.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    ' Types text into the box and raises one of its On... methods; Finish waits for it to return.
    Public Function Raise(text As String, method As String, e As EventArgs) As IAsyncResult
        Return OnMain.BeginInvoke(
            Sub()
                If text IsNot Nothing Then TextBox.Text = text
                TextBox.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(TextBox, {e})
            End Sub)
    End Function

    Public Sub Finish(raised As IAsyncResult)
        OnMain.EndInvoke(raised)
    End Sub

    ' Exit, which takes the icon from the tray.
    Public Sub Dispose() Implements IDisposable.Dispose
        Finish(OnMain.BeginInvoke(Sub() Main.GetMethod("MI_Exit_Click", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)))
    End Sub
End Class

Public Class TextBoxTests
    Implements IClassFixture(Of RunningMain)
    Private ReadOnly Program As RunningMain
    Private ReadOnly Enter As New KeyEventArgs(Keys.Enter)

    Public Sub New(program As RunningMain)
        Me.Program = program
    End Sub

    <Fact>
    Public Sub EnterStoresExistingFolderElseRestoresStoredOne()
        Dim stored As String = Program.Settings.SaveGameFolder
        Program.Finish(Program.Raise("", "OnKeyDown", Enter))
        Assert.Equal(stored, Program.TextBox.Text)

        Dim raised = Program.Raise(Path.Combine(stored, "missing"), "OnKeyDown", Enter)
        Dim box = Window("Directory Error")
        Assert.NotNull(box)
        Click(box(0) + box(2) \ 2, box(1) + 70) ' OK
        Program.Finish(raised)
        Assert.Equal(stored, Program.TextBox.Text)

        Dim folder = NewDir()
        Program.Finish(Program.Raise(folder, "OnKeyDown", Enter))
        Assert.Equal(folder, Program.Settings.SaveGameFolder)
        Assert.True(BackedUp(folder, Program.Settings.SaveGameNo + 1))
    End Sub

    <Fact>
    Public Sub DoubleClickStoresChosenFolder()
        Dim folder = NewDir()
        CType(Program.Field("FBD"), FolderBrowserDialog).SelectedPath = folder ' chosen in the dialog
        Dim raised = Program.Raise(Nothing, "OnDoubleClick", EventArgs.Empty)
        Dim dialog = Window("Browse For Folder")
        Assert.NotNull(dialog)
        Click(dialog(0) + 175, dialog(1) + 296) ' OK
        Program.Finish(raised)
        Assert.Equal(folder, Program.Settings.SaveGameFolder)
        Assert.Equal(folder, Program.TextBox.Text)
        Assert.True(BackedUp(folder, Program.Settings.SaveGameNo + 1))
    End Sub
End Class
