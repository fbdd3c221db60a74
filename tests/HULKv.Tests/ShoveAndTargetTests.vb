Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports Xunit

Public Class ShoveAndTargetTests
    ' A started script with the player's powers on (toggled with F5).
    Private Function Start() As HULKv
        Return StartWithPowers()
    End Function

    ' Turns the powers off again, so the next test's toggle turns them on.
    Private Sub Finish(h As HULKv)
        Press(h, Keys.F5)
        Run(h, 300)
    End Sub

    <Fact>
    Public Sub RunningShoveThrowsPedAndPropInTheWay()
        Dim h As HULKv = Start()
        Dim p As Ped = Game.Player.Character
        Dim v As Ped = World.CreatePed(New Model("a_m_y_skater_01"), New Vector3(0, 6, 0))
        Dim pr As Prop = World.CreateProp(New Model("prop_bin_01a"), New Vector3(0, 22, 0), False, False)
        ' Sprint and forward held: the player runs ahead.
        Game.PressControl(21, 2500)
        Game.PressControl(32, 2500)
        Run(h, 3000)
        Assert.True(v.IsRagdoll OrElse UI.Messages.Any(Function(m) m.StartsWith("[host] ped #" & v.Handle & " ragdoll")))
        Assert.True(v.Position.Y > 8)
        Assert.True(pr.Position.DistanceTo(New Vector3(0, 22, 0)) > 1)
        Finish(h)
    End Sub

    <Fact>
    Public Sub TheLookedAtEntityIsTheOneLifted()
        Dim h As HULKv = Start()
        Dim p As Ped = Game.Player.Character
        Dim ahead As Ped = World.CreatePed(New Model("a_m_y_skater_01"), New Vector3(0, 2, 0))
        Dim side As Ped = World.CreatePed(New Model("a_m_y_skater_01"), New Vector3(2, 0, 0))
        ' Looks along +X, at the ped on the side.
        p.Heading = 270
        Run(h, 600)
        Hold(h, Keys.E, 100)
        Run(h, 2500)
        Assert.True(side.IsAttached())
        Assert.False(ahead.IsAttached())
        Game.PressControl(24, 100)
        Run(h, 1500)
        Finish(h)
    End Sub
End Class
