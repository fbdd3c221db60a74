Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

' The tests share one world and one working folder, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Lays out a fresh game folder (scripts/ and its Scripts link) as the working folder, resets the
' host stand-in's world, and drives a script as the host does.
Public Module TestGame
    Public Sub NewGame()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "scripts"))
        Process.Start("ln", "-s scripts " & Path.Combine(dir, "Scripts")).WaitForExit()
        Environment.CurrentDirectory = dir
        World.Reset()
    End Sub

    ' Ticks the script at its Interval for ms milliseconds of real time.
    Public Sub Run(s As Script, ms As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            World.Advance()
            s.RaiseTick()
            Threading.Thread.Sleep(s.Interval)
        Loop While clock.ElapsedMilliseconds < ms
    End Sub

    ' Presses and releases a key.
    Public Sub Press(s As Script, k As Keys)
        s.RaiseKeyDown(k)
        s.RaiseKeyUp(k)
    End Sub

    Public Function IniText(name As String) As String
        Return File.ReadAllText(Path.Combine("scripts", name))
    End Function
End Module
