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
        SyncLock UI.Messages
            UI.Messages.Clear()
        End SyncLock
    End Sub

    ' A script started as the host starts it: its first tick, 200 ms after load, runs the init.
    ' ini, when given, is the script's own INI file before the start.
    Public Function Start(Of T As {Script, New})(Optional ini As String = Nothing, Optional freshGame As Boolean = True) As T
        If freshGame Then NewGame()
        If ini IsNot Nothing Then File.WriteAllText(Path.Combine("scripts", GetType(T).Name & ".ini"), ini)
        Dim s As New T()
        Threading.Thread.Sleep(220)
        s.RaiseTick()
        ' The menu ignores keys for 500 ms after it is built.
        Threading.Thread.Sleep(520)
        Return s
    End Function

    ' Opens the script's menu and selects the named item.
    Public Sub Choose(s As Script, menu As TMenu, name As String)
        menu.showMenu()
        menu.index = CShort(menu.itens.IndexOf(menu.findItem(name)))
        Press(s, Keys.Return)
    End Sub

    ' Ticks the script for ms milliseconds of real time, at its Interval but, like the game, at
    ' most once a frame (60 frames a second).
    Public Sub Run(s As Script, ms As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            World.Advance()
            s.RaiseTick()
            Threading.Thread.Sleep(System.Math.Max(s.Interval, 16))
        Loop While clock.ElapsedMilliseconds < ms
    End Sub

    ' Holds a key down for ms of ticks.
    Public Sub Hold(s As Script, k As Keys, ms As Integer)
        Game.PressKey(k) : s.RaiseKeyDown(k)
        Run(s, ms)
        Game.ReleaseKey(k) : s.RaiseKeyUp(k)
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
