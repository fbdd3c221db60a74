Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

Public Class PowersTests
    ''' <summary>
    ''' StartWithPowers clears the shared hulks, binds F5 and turns the powers on. freshGame False
    ''' keeps a folder the test has already laid out.
    ''' </summary>
    Private Function Start(Optional freshGame As Boolean = True) As HULKv
        Return StartWithPowers(freshGame)
    End Function

    ''' <summary>
    ''' A kind other than vehicle, ped or prop is taken as a prop model name, and every prop is
    ''' created with both CreateProp flags False.
    ''' </summary>
    Private Function Spawn(kind As String, pos As Vector3) As Entity
        Select Case kind
            Case "vehicle" : Return World.CreateVehicle(New Model("sultan"), pos)
            Case "ped" : Return World.CreatePed(New Model("a_m_y_skater_01"), pos)
            Case "prop" : Return World.CreateProp(New Model("prop_dumpster_01a"), pos, False, False)
            Case Else : Return World.CreateProp(New Model(kind), pos, False, False)
        End Select
    End Function

    <Fact>
    Public Sub JumpLeavesTheGround()
        Dim h As HULKv = Start()
        ' Control 22 is held for 100 ms, and 600 ms of ticks later the player must be above Z 3
        ' and still moving up.
        Game.PressControl(22, 100)
        Run(h, 600)
        Assert.True(Game.Player.Character.Position.Z > 3)
        Assert.True(Game.Player.Character.Velocity.Z > 0)
    End Sub

    ' The longest ragdoll the host reports for a ped, 0 for none.
    Private Function RagdollMs(p As Ped) As Integer
        Dim tag As String = "[host] ped #" & p.Handle & " ragdoll "
        ' Takes the number right after the tag in every matching message and keeps the largest.
        ' For example, messages with "ragdoll 900" and "ragdoll 1500" give 1500, and no message at
        ' all gives 0 through DefaultIfEmpty. A token that is not a number makes CInt throw.
        Return UI.Messages.Where(Function(m) m.StartsWith(tag)).Select(Function(m) CInt(m.Substring(tag.Length).Split(" "c)(0))).DefaultIfEmpty(0).Max()
    End Function

    <Fact>
    Public Sub HardLandingHitsPedsAndVehiclesAroundHarderThanSoftOne()
        Dim h As HULKv = Start()
        Dim p As Ped = Game.Player.Character
        Dim soft As Ped = Spawn("ped", New Vector3(3, 0, 0))
        p.Position = New Vector3(0, 0, 6)
        Run(h, 1500)
        ' The soft ped is deleted so the hard landing from Z 30 cannot hit it too. Its messages
        ' stay in UI.Messages, so RagdollMs still reads them.
        soft.Delete()
        Dim v As Ped = Spawn("ped", New Vector3(3, 0, 0))
        Dim car As Vehicle = Spawn("vehicle", New Vector3(-5, 0, 0))
        p.Position = New Vector3(0, 0, 30)
        Run(h, 2500)
        Assert.True(RagdollMs(v) > RagdollMs(soft))
        Assert.True(v.Health < 200)
        ' Both are thrown away from the landing point: the ped from X 3 past X 4, and the car from
        ' X -5 past X -6.
        Assert.True(v.Position.X > 4)
        Assert.True(car.Position.X < -6)
        Assert.Contains([Function].Calls, Function(c) c.Hash = Hash.SET_VEHICLE_DAMAGE AndAlso c.Args(0) Is car)
    End Sub

    <Fact>
    Public Sub AttackSeenByPoliceRaisesWantedAndArmyComesAtFour()
        Dim h As HULKv = Start()
        ' The cop at (8, 8, 0) is the witness, and the ped spawned close in front of the player is
        ' the one attacked with control 24.
        World.CreatePed(New Model("s_m_y_cop_01"), New Vector3(8, 8, 0))
        Spawn("ped", New Vector3(-0.5F, 1.2F, 0))
        Run(h, 300)
        Game.PressControl(24, 100)
        Run(h, 1500)
        Assert.True(Game.Player.WantedLevel >= 1)
        ' After wanted level 4 is set, 2.5 s of ticks must bring an insurgent or valkyrie and a
        ' marine seated in a vehicle.
        Game.Player.WantedLevel = 4
        Run(h, 2500)
        Assert.Contains(World.GetAllVehicles(), Function(v) v.Model.ToString() = "insurgent" OrElse v.Model.ToString() = "valkyrie")
        Assert.Contains(World.GetAllPeds(), Function(p) p.Model.ToString() = "s_m_y_marine_01" AndAlso p.IsInVehicle())
    End Sub

    <Fact>
    Public Sub AttackSoundPlaysFromItsFile()
        ' The game folder is made first so the sound files land in it, and Start(False) then keeps
        ' that folder instead of laying out a new one.
        NewGame()
        Directory.CreateDirectory("scripts/HULKv")
        File.WriteAllText("scripts/HULKv/shout1.wav", "RIFF")
        File.WriteAllText("scripts/HULKv/attack1.wav", "RIFF")
        Dim out As New StringWriter(), old As TextWriter = Console.Out
        ' Console output is captured for the [bass] lines and put back in Finally, even when a
        ' step throws.
        Console.SetOut(out)
        Try
            Dim h As HULKv = Start(False)
            Spawn("ped", New Vector3(-0.5F, 1.2F, 0))
            ' With shout1.wav the powers-on shout runs until its sound ends (1.5 s) and holds off attacks.
            Run(h, 1500)
            Game.PressControl(24, 100)
            Run(h, 1500)
        Finally
            Console.SetOut(old)
        End Try
        Assert.Matches("\[bass\] play .*attack1\.wav", out.ToString())
    End Sub

    <Fact>
    Public Sub MeleeHitsPedVehicleAndTargetedProp()
        Dim h As HULKv = Start()
        Dim v As Ped = Spawn("ped", New Vector3(-0.5F, 1.2F, 0))
        Dim car As Entity = Spawn("vehicle", New Vector3(1.5F, 2.5F, 0))
        Dim pr As Entity = Spawn("prop_bin_01a", New Vector3(0, 1.6F, 1))
        ' Frozen at Z 1, the bin stays put unless the melee moves it, so ending more than 1 from
        ' its spot means it was hit.
        pr.FreezePosition = True
        ' The melee moves come in random order; one seed gives the same order every run.
        HulkvState.SeedRandom()
        ' The target scan runs every 20th tick (a third of a second at 60 ticks a second).
        Run(h, 500)
        Game.PressControl(24, 100)
        Run(h, 1500)
        Assert.True(v.Health < 200)
        Assert.True(v.Position.DistanceTo(Vector3.Zero) > 5)
        Assert.True(car.Position.DistanceTo(Vector3.Zero) > 10)
        Assert.Contains(UI.Messages, Function(m) m.StartsWith("[host] vehicle #" & car.Handle & " door"))
        Assert.True(pr.Position.DistanceTo(New Vector3(0, 1.6F, 1)) > 1)
    End Sub

    <Fact>
    Public Sub ThunderClapThrowsPedsVehiclesAndPropsAround()
        Dim h As HULKv = Start()
        Dim v As Ped = Spawn("ped", New Vector3(3, 0, 0))
        Dim car As Entity = Spawn("vehicle", New Vector3(-4, -1, 0))
        Dim pr As Entity = Spawn("prop_bin_01a", New Vector3(0, 3, 0))
        ' T is the default hkThunderClap key, held here for a second. Each entity must end farther
        ' from the player on its own side.
        Hold(h, Keys.T, 1000)
        Run(h, 1500)
        Assert.True(v.Health < 200)
        Assert.True(v.Position.X > 6)
        Assert.True(car.Position.X < -5)
        Assert.True(pr.Position.Y > 4)
    End Sub

    <Theory>
    <InlineData("vehicle", 2.5F)>
    <InlineData("ped", 1.2F)>
    <InlineData("prop", 1.2F)>
    Public Sub LiftWithEThenThrowAtTheTarget(kind As String, dist As Single)
        Dim h As HULKv = Start()
        ' The entity is spawned within reach along +Y: 2.5 for a vehicle and 1.2 for a ped or
        ' prop. The victim 15 ahead is what the throw must hit.
        Dim e As Entity = Spawn(kind, New Vector3(0, dist, 0))
        Dim victim As Ped = Spawn("ped", New Vector3(0, 15, 0))
        ' The target scan runs every 20th tick (a third of a second at 60 ticks a second).
        Run(h, 500)
        Hold(h, Keys.E, 100)
        Run(h, 2500)
        Assert.True(e.IsAttached())
        ' A lifted vehicle is seen from behind and above it, until it is thrown.
        Dim cam As Camera = World.RenderingCamera
        If kind = "vehicle" Then Assert.True(cam.IsActive AndAlso cam.Position.DistanceTo(GameplayCamera.Position) > 1)
        Game.PressControl(24, 100)
        Run(h, 1500)
        Assert.False(e.IsAttached())
        Assert.True(e.Position.Y > 10)
        Assert.True(victim.Health < 200)
        Assert.Null(World.RenderingCamera)
        ' The camera is taken before the throw and is Nothing for a ped or prop lift, hence the
        ' guard. A vehicle's camera must no longer exist after the throw.
        If cam IsNot Nothing Then Assert.False([Function].Call(Of Boolean)(Hash.DOES_CAM_EXIST, cam))
    End Sub

    <Fact>
    Public Sub ThrowThatNeverGetsUnderWayDropsTheEntity()
        Dim h As HULKv = Start()
        Dim e As Entity = Spawn("prop", New Vector3(0, 1.2F, 0))
        Run(h, 500)
        Hold(h, Keys.E, 100)
        Run(h, 2500)
        Game.PressControl(24, 100)
        ' The throw animation is cut off after every frame, so each restart of it fails too.
        For i As Integer = 1 To 120
            Run(h, 16)
            Game.Player.Character.Task.ClearAllImmediately()
        Next
        Assert.False(e.IsAttached())
    End Sub

    <Fact>
    Public Sub LampPoleBecomesHandWeaponAndEDiscardsIt()
        Dim h As HULKv = Start()
        Hold(h, Keys.E, 100)
        Run(h, 500)
        Assert.DoesNotContain([Function].Calls, Function(c) c.Hash = Hash.ATTACH_ENTITY_TO_ENTITY)
        Dim pole As Entity = Spawn("prop_streetlight_01", New Vector3(0, 1.2F, 0))
        Run(h, 500)
        Hold(h, Keys.E, 100)
        Run(h, 2500)
        Assert.True(pole.IsAttached())
        Dim v As Ped = Spawn("ped", Game.Player.Character.Position + GameplayCamera.Direction * 1.5F)
        Game.PressControl(24, 100)
        Run(h, 1500)
        Assert.True(v.Health < 200)
        Assert.True(pole.IsAttached())
        Dim health As Integer = Game.Player.Character.Health
        Hold(h, Keys.E, 100)
        Run(h, 500)
        Assert.False(pole.IsAttached())
        ' Discarding the pole with E must leave the player's health as it was.
        Assert.Equal(health, Game.Player.Character.Health)
    End Sub

End Class
