Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

' The host's part, played by a console program: loads the script assemblies, creates their Script
' classes, ticks them at their Interval and takes the player's and the game's commands from
' standard input (see README.md).
Module Program
    Private scripts As New List(Of Script)

    Sub Main(args As String())
        Dim files As IEnumerable(Of String) = If(args.Length > 0, args, Directory.GetFiles("scripts", "*.dll"))
        For Each f As String In files
            For Each t As Type In Assembly.LoadFrom(Path.GetFullPath(f)).GetTypes()
                If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                    scripts.Add(CType(Activator.CreateInstance(t), Script))
                    Console.WriteLine("[host] loaded " & t.Name & " from " & Path.GetFileName(f))
                End If
            Next
        Next
        World.Reset()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            line = line.Trim()
            If line <> "" AndAlso Not line.StartsWith("#") Then
                Console.WriteLine("> " & line)
                If Not Run(line.Split(" "c)) Then Exit While
            End If
            line = Console.ReadLine()
        End While
    End Sub

    ' Runs one command; False on quit.
    Private Function Run(w As String()) As Boolean
        Select Case w(0).ToLower()
            Case "wait" : Tick(CInt(w(1)))
            Case "key" : KeyDown(ToKey(w(1))) : KeyUp(ToKey(w(1)))
            Case "hold" : Game.PressKey(ToKey(w(1))) : KeyDown(ToKey(w(1)))
            Case "release" : Game.ReleaseKey(ToKey(w(1))) : KeyUp(ToKey(w(1)))
            Case "control" : Game.PressControl(ToControl(w(1)), If(w.Length > 2, CInt(w(2)), 500))
            Case "pad" : Game.UsingPad = w(1) = "on"
            Case "type" : Game.KeyboardText = String.Join(" ", w.Skip(1))
            Case "cancel" : Game.CancelKeyboard()
            Case "spawn" : Spawn(w)
            Case "state" : Console.Write(World.Describe())
            Case "menu" : RequestMenu(w(1))
            Case "health" : Game.Player.Character.Health = CInt(w(1))
            Case "quit" : Return False
            Case Else : Console.WriteLine("[host] unknown command: " & w(0))
        End Select
        Return True
    End Function

    ' Ticks every script for ms milliseconds of real time, at its Interval but, like the game, at
    ' most once a frame (60 frames a second).
    Private Sub Tick(ms As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim last As New Dictionary(Of Script, Long)
        Do
            World.Advance()
            For Each s As Script In scripts.ToArray()
                If Not last.ContainsKey(s) OrElse clock.ElapsedMilliseconds - last(s) >= s.Interval Then
                    last(s) = clock.ElapsedMilliseconds
                    Guard(s, Sub() s.RaiseTick())
                End If
            Next
            Threading.Thread.Sleep(16)
        Loop While clock.ElapsedMilliseconds < ms
    End Sub

    Private Sub KeyDown(k As Keys)
        For Each s As Script In scripts.ToArray() : Guard(s, Sub() s.RaiseKeyDown(k)) : Next
    End Sub

    Private Sub KeyUp(k As Keys)
        For Each s As Script In scripts.ToArray() : Guard(s, Sub() s.RaiseKeyUp(k)) : Next
    End Sub

    ' Like the real host, a script whose event throws is aborted.
    Private Sub Guard(s As Script, a As Action)
        Try
            a()
        Catch ex As Exception
            Console.WriteLine("[host] " & s.GetType().Name & " aborted: " & ex.ToString())
            scripts.Remove(s)
        End Try
    End Sub

    Private Function ToKey(name As String) As Keys
        Return CType([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    ' A game control by id, or by its name in the scripts' THelper.controls.
    Private Function ToControl(name As String) As Integer
        Dim id As Integer
        If Integer.TryParse(name, id) Then Return id
        For Each s As Script In scripts
            Dim t As Type = s.GetType().Assembly.GetType("THelper+controls")
            If t IsNot Nothing Then Return CInt([Enum].Parse(t, name, True))
        Next
        Throw New ArgumentException("unknown control " & name)
    End Function

    ' spawn ped|vehicle|prop MODEL [x y z]: at the given point, or 5 m in front of the player.
    Private Sub Spawn(w As String())
        Dim player As Ped = Game.Player.Character
        Dim pos As Vector3 = player.GetOffsetInWorldCoords(New Vector3(0, 5, 0))
        If w.Length > 5 Then pos = New Vector3(CSng(w(3)), CSng(w(4)), CSng(w(5)))
        Dim m As New Model(w(2))
        Dim e As Entity
        Select Case w(1).ToLower()
            Case "ped" : e = World.CreatePed(m, pos)
            Case "vehicle" : e = World.CreateVehicle(m, pos)
            Case Else : e = World.CreateProp(m, pos, False, False)
        End Select
        Console.WriteLine("[host] spawned " & w(1) & " " & w(2) & " handle " & e.Handle & " at " & pos.ToString())
    End Sub

    ' What the author's separate menu program does: asks a script to show its menu.
    Private Sub RequestMenu(script As String)
        Dim ini As String = Path.Combine("scripts", "FenvoVia.ini")
        Dim lines As New List(Of String)
        If File.Exists(ini) Then lines.AddRange(File.ReadAllLines(ini).Where(Function(l) Not l.Trim().StartsWith("menu=")))
        Dim i As Integer = lines.FindIndex(Function(l) l.Trim() = "[display]")
        If i < 0 Then lines.Add("[display]") : i = lines.Count - 1
        lines.Insert(i + 1, "menu=" & script)
        File.WriteAllLines(ini, lines)
    End Sub
End Module
