Imports System.Threading
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports Xunit

Public Class EnemyTests
    Private Shared Function Spawn(ByRef h As HULKv) As Ped
        NewGame()
        h = New HULKv()
        Thread.Sleep(220) : h.RaiseTick() : Thread.Sleep(520)
        h.mMenu.showMenu()
        h.mMenu.index = 1
        Press(h, Keys.Return)
        Return World.GetAllPeds().Last(Function(p) p.Handle <> Game.Player.Character.Handle)
    End Function

    Private Shared Function Fld(o As Object, n As String) As Object
        Return o.GetType().GetField(n, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).GetValue(o)
    End Function

    <Fact>
    Public Sub Explore()
        Dim h As HULKv = Nothing
        Dim hulk = Spawn(h)
        Dim hx = Single.Parse(Environment.GetEnvironmentVariable("HX"))
        Dim sx = Single.Parse(Environment.GetEnvironmentVariable("SX"))
        hulk.Position = New Vector3(hx, 0, 0)
        Dim skater = World.CreatePed(New Model("a_m_y_skater_01"), New Vector3(sx, 0, 0))
        Dim n0 = Native.Function.Calls.Count
        Dim lst = CType(GetType(HULKv).GetField("C70A1", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList)
        Dim en = lst(0)
        Dim sw = Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < 4000
            Run(h, 100)
            Dim t = CType(Fld(en, "ai_targetEntity"), Entity)
            Dim pk = CType(Fld(en, "ai_pickupEntTarget"), Entity)
            Console.WriteLine($"pk {If(pk Is Nothing, "-", pk.Handle.ToString())} lifted {Fld(en, "entLifted")} bb {Fld(en, "baseball")} cnt {Fld(en, "ai_iWntChargeCount")} skrag {skater.IsRagdoll}")
            Console.WriteLine($"{sw.ElapsedMilliseconds} hulk {hulk.Position} tgt {If(t Is Nothing, "-", t.Handle.ToString())} pick {Fld(en, "ai_bPickupEntTarget")} lift {Fld(en, "liftEntStep")} pstep {Fld(en, "bPickingUpEntStep")} alive {Fld(en, "alive")} rag {Fld(en, "isRagdoll")} inAir {Fld(en, "inAir")} skater {skater.Position} {skater.Health} player {Game.Player.Character.Health}")
        Loop
        Console.WriteLine(World.Describe())
        For Each c In Native.Function.Calls.Skip(n0).ToList()
            If c.Hash.ToString().StartsWith("TASK") Then Console.WriteLine("CALL " & c.Hash.ToString() & " " & String.Join(",", c.Args.Select(Function(a) If(TypeOf a Is Entity, "#" & CType(a, Entity).Handle, CStr(a)))))
        Next
    End Sub
End Class
