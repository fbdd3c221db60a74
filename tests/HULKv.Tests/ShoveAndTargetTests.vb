Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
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
        Dim pr As Prop = World.CreateProp(New Model("prop_bin_01a"), New Vector3(0, 14, 0), False, False)
        Game.PressControl(21, 2500)
        Game.PressControl(32, 2500)
        ' The game runs the player forward while sprint and forward are held; the stand-in does not.
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            p.Velocity = GameplayCamera.Direction * 8
            Run(h, 16)
        Loop While clock.ElapsedMilliseconds < 2500
        Run(h, 500)
        Assert.True(v.IsRagdoll OrElse UI.Messages.Any(Function(m) m.StartsWith("[host] ped #" & v.Handle & " ragdoll")))
        Assert.True(v.Position.Y > 8)
        Assert.True(pr.Position.DistanceTo(New Vector3(0, 14, 0)) > 1)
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

    <Fact>
    Public Sub LiftCameraFollowsLiftedVehicleAndIsReleasedAfter()
        Dim h As HULKv = Start()
        Dim car As Vehicle = World.CreateVehicle(New Model("sultan"), New Vector3(0, 2.5F, 0))
        Run(h, 500)
        Hold(h, Keys.E, 100)
        Run(h, 2500)
        Assert.True(car.IsAttached())
        Dim cam As Camera = World.RenderingCamera
        Assert.NotNull(cam)
        Assert.True(cam.IsActive)
        Assert.True(cam.Position.DistanceTo(GameplayCamera.Position) > 1)
        Game.PressControl(24, 100)
        Run(h, 2000)
        Assert.False(car.IsAttached())
        Assert.Null(World.RenderingCamera)
        Assert.False([Function].Call(Of Boolean)(Hash.DOES_CAM_EXIST, cam))
        Finish(h)
    End Sub
End Class
