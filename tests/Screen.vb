<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the program as a person would: started with mono on the display and tray that .ci/run starts
' (trayer at the top left, so the first tray icon is at 12,12), answered with xdotool's mouse clicks.
Public Module Screen
    Public ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TombRaider8AutoSaver.exe")

    Public Function Until(done As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until done()
            If Date.Now > deadline Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function Xdo(args As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    Public Sub Click(x As Integer, y As Integer)
        Xdo(String.Format("mousemove {0} {1} click 1", x, y))
    End Sub

    ' The geometry lines of every window that shows.
    Public Function Shown() As String
        Return Xdo("search --onlyvisible --name """" getwindowgeometry %@")
    End Function

    ' X, Y and width of the window named title once it is placed, or Nothing.
    Public Function Window(title As String) As Integer()
        If Not Until(Function() Xdo("search --onlyvisible --name """ & title & """").Length > 0) Then Return Nothing
        Thread.Sleep(1000) ' a new window is placed after it shows
        Dim shell = Xdo("search --onlyvisible --name """ & title & """ getwindowgeometry --shell %1").Split(ChrW(10))
        Return {CInt(shell(1).Substring(2)), CInt(shell(2).Substring(2)), CInt(shell(3).Substring(6))}
    End Function

    ' Right-clicks the first tray icon and, once its menu shows, picks Exit, the menu's last item.
    Public Function ExitFromTray() As Boolean
        Xdo("mousemove 12 12 click 3")
        If Not Until(Function() Shown().Contains("Geometry: 224x48")) Then Return False
        Xdo("key Up Return")
        Return True
    End Function

    ' A new folder with an empty home folder in it.
    Public Function NewDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "home"))
        Return dir
    End Function

    ' Whether the tray icon shows; the program watches its folder from then on.
    Public Function IconShown() As Boolean
        Return Until(Function() Shown().Contains("Position: 1,1 "))
    End Function

    ' Rewrites the autosave in folder (times over, a burst) and waits for backup n with its last bytes;
    ' writes again while the program may not watch the folder yet.
    Public Function BackedUp(folder As String, n As Integer, Optional times As Integer = 1) As Boolean
        Dim backup = Path.Combine(folder, "Save Game - " & n & ".TRUSave")
        For tries = 1 To 4
            Dim bytes As Byte() = Nothing
            For i = 1 To times
                bytes = Guid.NewGuid().ToByteArray()
                File.WriteAllBytes(Path.Combine(folder, "Autosave.TRUSave"), bytes)
                Thread.Sleep(300)
            Next
            If Until(Function() File.Exists(backup) AndAlso File.ReadAllBytes(backup).SequenceEqual(bytes), 5) Then Return True
        Next
        Return False
    End Function
End Module

' The program started with mono in dir, with dir/home as HOME; ended when disposed.
Public Class Started
    Implements IDisposable
    Public ReadOnly Process As Process

    Public Sub New(dir As String)
        Dim info As New ProcessStartInfo("mono", """" & Exe & """") With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("HOME") = Path.Combine(dir, "home")
        Process = Diagnostics.Process.Start(info)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then Process.Kill()
        Process.WaitForExit()
    End Sub
End Class
