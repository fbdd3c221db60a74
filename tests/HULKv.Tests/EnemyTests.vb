Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

' The enemy hulk's fight, driven through HULKv as the host does. The player stands at the origin.
Public Class EnemyTests
    Implements IDisposable
    Private h As HULKv
    Private hulk As Ped

    ' Starts HULKv, spawns an enemy hulk from the menu and places it at pos.
    Private Sub SpawnEnemy(pos As Vector3)
        Dispose()
        h = Start(Of HULKv)()
        Choose(h, h.mMenu, "spawn")
        hulk = World.GetAllPeds().Single(Function(p) p.Handle <> Game.Player.Character.Handle)
        hulk.Position = pos
    End Sub

    ' Drops the hulks registered by this or an earlier test, so they do not run in the next one.
    Public Sub Dispose() Implements IDisposable.Dispose
        HulkvState.Clear()
    End Sub

    Private Shared Function NewPed(x As Single, y As Single, z As Single) As Ped
        Return World.CreatePed(New Model("a_m_y_skater_01"), New Vector3(x, y, z))
    End Function

    ' True when the hulk has been tasked to go to target.
    Private Function GoesTo(target As Entity) As Boolean
        Return Native.Function.Calls.ToList().Any(Function(c) c.Hash = Hash.TASK_GO_TO_ENTITY AndAlso c.Args(0) Is hulk AndAlso c.Args(1) Is target)
    End Function

    <Fact>
    Public Sub NearestPedIsAttacked()
        SpawnEnemy(New Vector3(30, 0, 0))
        Dim ped As Ped = NewPed(28.5, 0, 0)
        Dim hit As Boolean = False
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While Not hit AndAlso clock.ElapsedMilliseconds < 2500
            Run(h, 50)
            hit = ped.IsRagdoll OrElse ped.Health < 200
        Loop
        Assert.True(hit)
        Assert.Equal(200, Game.Player.Character.Health)
    End Sub

    <Fact>
    Public Sub PedOutOfReachIsChased()
        SpawnEnemy(New Vector3(30, 0, 0))
        Dim ped As Ped = NewPed(22, 0, 0)
        Run(h, 700)
        Assert.True(GoesTo(ped))
    End Sub

    ' A bullet from shooter hits the hulk.
    Private Sub Shoot(shooter As Ped)
        Dim from As Vector3 = shooter.Position + Vector3.WorldUp
        Dim [to] As Vector3 = hulk.Position + Vector3.WorldUp
        Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, from.X, from.Y, from.Z, [to].X, [to].Y, [to].Z, 10, True, 0, shooter, True, False, 1000.0F)
    End Sub

    <Fact>
    Public Sub PedThatHurtItIsTargetedBeforeTheNearest()
        SpawnEnemy(New Vector3(30, 0, 0))
        Dim nearest As Ped = NewPed(28, 0, 0)
        Dim shooter As Ped = NewPed(30, 20, 0)
        Shoot(shooter)
        Run(h, 700)
        Assert.True(GoesTo(shooter))
        Assert.False(GoesTo(nearest))
    End Sub

    <Fact>
    Public Sub PlayerWhoHurtItFromAfarIsTarget()
        SpawnEnemy(New Vector3(30, 0, 0))
        ' Out of his reach, so he walks to it rather than fights it.
        Dim nearer As Ped = NewPed(21, 6, 0)
        Shoot(Game.Player.Character)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While Not GoesTo(Game.Player.Character) AndAlso clock.ElapsedMilliseconds < 1500
            Run(h, 50)
        Loop
        Assert.True(GoesTo(Game.Player.Character))
    End Sub

    <Fact>
    Public Sub PlayerWithin15mIsTarget()
        SpawnEnemy(New Vector3(12, 0, 0))
        Dim nearer As Ped = NewPed(14, 0, 0)
        Run(h, 700)
        Assert.True(GoesTo(Game.Player.Character))
        Assert.False(GoesTo(nearer))
    End Sub

    <Fact>
    Public Sub NothingToChaseLeapsAway()
        SpawnEnemy(New Vector3(300, 0, 0))
        Run(h, 800)
        Assert.True(hulk.Position.DistanceTo(New Vector3(300, 0, 0)) > 3)
    End Sub

    <Fact>
    Public Sub VehicleIsPickedUp()
        SpawnEnemy(New Vector3(30, 0, 0))
        HulkvState.SeedRandom()
        ' A target the hulk cannot reach makes him look for something to throw.
        Dim ped As Ped = NewPed(30, 14, 8)
        ped.FreezePosition = True
        Dim car As Vehicle = World.CreateVehicle(New Model("blista"), New Vector3(32, 0, 0))
        Dim held As Boolean = False
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While Not held AndAlso clock.ElapsedMilliseconds < 5000
            Run(h, 50)
            held = car.IsAttached() AndAlso car.Position.DistanceTo(hulk.Position) < 3
        Loop
        Assert.True(held)
    End Sub

    <Fact>
    Public Sub TargetInReachIsAttackedOnTheWayToAPickup()
        SpawnEnemy(New Vector3(30, 0, 0))
        ' His choices are random; one seed makes them the same every run.
        HulkvState.SeedRandom()
        Dim ped As Ped = NewPed(30, 14, 8)
        ped.FreezePosition = True
        Dim car As Vehicle = World.CreateVehicle(New Model("blista"), New Vector3(45, 0, 0))
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While Not GoesTo(car) AndAlso clock.ElapsedMilliseconds < 5000
            Run(h, 50)
        Loop
        ' Still out of reach, but within 4 m of him.
        ped.Position = hulk.Position + New Vector3(0, 1, 3.2F)
        Dim n As Integer = Native.Function.Calls.Count
        Run(h, 1500)
        Assert.Contains(Native.Function.Calls.Skip(n).ToList(), Function(c) c.Hash = Hash.TASK_PLAY_ANIM AndAlso c.Args(0) Is hulk AndAlso CStr(c.Args(1)).StartsWith("melee"))
    End Sub

    <Fact>
    Public Sub KilledAtOneBlowRespawnsNearBy()
        SpawnEnemy(New Vector3(30, 0, 0))
        Run(h, 200)
        Dim old As Ped = hulk
        Native.Function.Call(Hash.SET_ENTITY_HEALTH, old, 0)
        Run(h, 300)
        Assert.False(Entity.Exists(old))
        Dim newHulk As Ped = World.GetAllPeds().Single(Function(p) p.Model = old.Model)
        Assert.True(newHulk.IsAlive)
        Assert.True(newHulk.Health > 4000)
        Assert.True(newHulk.Position.DistanceTo(New Vector3(30, 0, 0)) < 15)
    End Sub

    ' Runs until the first army vehicle sent after the hulk has come (a few seconds after he
    ' appears) and returns its crew.
    Private Function ArmyCrew() As Ped()
        Dim crew As Ped() = {}
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While crew.Length = 0 AndAlso clock.ElapsedMilliseconds < 8000
            Run(h, 100)
            crew = THelper.getHeavyCarsList(hulk).SelectMany(Function(c) c.crew).ToArray()
        Loop
        Return crew
    End Function

    <Fact>
    Public Sub DeadEnemyIsRemovedAndArmyCalledOff()
        SpawnEnemy(New Vector3(30, 0, 0))
        Dim crew As Ped() = ArmyCrew()
        Assert.NotEmpty(crew)
        For Each p As Ped In crew : p.Task.Calls.Clear() : Next
        ' Blows of at most 1000 kill him without a respawn.
        Do While hulk.IsAlive
            hulk.Health = System.Math.Max(0, hulk.Health - 900)
            Run(h, 20)
        Loop
        Run(h, 100)
        Assert.Empty(THelper.getHeavyCarsList(hulk))
        Assert.All(crew, Sub(p) Assert.Contains("ClearAll", p.Task.Calls))
        ' His own tick, which asks every time whether he is in the air, runs no more.
        Dim n As Integer = Native.Function.Calls.Count
        Run(h, 300)
        Assert.DoesNotContain(Native.Function.Calls.Skip(n).ToList(), Function(c) c.Hash = Hash.IS_ENTITY_IN_AIR AndAlso c.Args(0) Is hulk)
    End Sub

    <Fact>
    Public Sub TroopsAndArmyVehiclesHuntEnemy()
        SpawnEnemy(New Vector3(30, 0, 0))
        ArmyCrew()
        Dim troop As Ped = World.GetAllPeds().First(Function(p) p.Model.ToString().Contains("marine") AndAlso p.CurrentVehicle Is Nothing)
        Assert.True(troop.Weapons.HasWeapon(WeaponHash.CarbineRifle) OrElse troop.Weapons.HasWeapon(WeaponHash.AssaultRifle))
        Assert.NotEqual(hulk.RelationshipGroup, troop.RelationshipGroup)
        Assert.Equal(5, Native.Function.Call(Of Integer)(Hash.GET_RELATIONSHIP_BETWEEN_GROUPS, troop.RelationshipGroup, hulk.RelationshipGroup))
        Dim army As Vehicle = World.GetAllVehicles().First(Function(v) v.Model = New Model("insurgent"))
        Assert.Contains(Native.Function.Calls.ToList(), Function(c) c.Hash = Hash.TASK_VEHICLE_CHASE AndAlso c.Args(0) Is army.GetPedOnSeat(VehicleSeat.Driver) AndAlso c.Args(1) Is hulk)
    End Sub

    <Fact>
    Public Sub BreaksFreeAfterFiveRagdolls()
        SpawnEnemy(New Vector3(10, 0, 0))
        ' Held in place, so the velocities add up where they can be read.
        hulk.FreezePosition = True
        Run(h, 300)
        For i As Integer = 1 To 5
            Dim before As Single = hulk.Velocity.Z
            hulk.CanRagdoll = True
            Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, hulk, 100, 100, 0, False, False, False)
            Run(h, 300)
            ' Only the fifth ragdoll throws him up and out of it.
            Assert.Equal(i = 5, hulk.Velocity.Z - before > 30)
        Next
    End Sub
End Class
