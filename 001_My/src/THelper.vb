Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Un4seen.Bass

' Helpers both parts call (entities, geometry, animation, sound, effects, input, army vehicles).
' Compiled into each script assembly, so getScriptname names the assembly it sits in.
Public Module THelper

#Region "Types"

    ' Play-anim flag bits of TASK_PLAY_ANIM.
    <Flags>
    Public Enum animFlags
        normal = 0
        armFullbody = 0
        [Loop] = 1
        unk2_air = 2
        enablecontinuousanims = 2
        noInterruptToOtherAnims = 8
        upperBody = 16
        allowRotation = 32
        SECONDARY_AND_STARTAURPHASE = 32
    End Enum

    ' The game's explosion type ids.
    Public Enum TExplosionType
        Car = 7
        Bike = 10
        Bullet = 18
        Train = 26
        Tanker = 31
    End Enum

    ' The game's decal type ids.
    Public Enum TDecalTypes
        bang_concrete_bang = 10000
    End Enum

    Public Enum HeavyCarType
        insurgent
        tank
        valkyrie
        savage
        buzzard
    End Enum

    ' GET_PED_TYPE values of law enforcement; Other for every other ped.
    Public Enum pedType
        Other = 0
        Cop = 6
        SWAT = 27
        Army = 29
    End Enum

    ' The game's control ids.
    Public Enum controls
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_COVER = 44
        INPUT_RELOAD = 45
    End Enum

    ' An animation dictionary name that can be loaded.
    Public Class TAnimDict
        Public dict As String

        Public Sub New(pDict As String)
            dict = pDict
        End Sub

        Public Sub request()
            [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
        End Sub
    End Class

    ' A sound file playing at a position (see play3DSound). channel 0 means nothing plays.
    Public Class T3DSoundPlayer
        Public channel As Integer = 0
        Public isPlayer As Boolean

        Public Function isPlaying() As Boolean
            Try
                Return channel <> 0 AndAlso Bass.BASS_ChannelIsActive(channel) = BASSActive.BASS_ACTIVE_PLAYING
            Catch
                Return False
            End Try
        End Function

        Public Sub stopPlay()
            If channel = 0 Then Exit Sub
            Try
                Bass.BASS_ChannelStop(channel)
                Bass.BASS_StreamFree(channel)
            Catch
            End Try
            channel = 0
        End Sub
    End Class

    ' A struck or thrown entity: tick() drives it along flightDir until it moves at
    ' desiredSpeed × |flightDir| × hitForceCoef, then waits until it slows down or lands.
    Public Class TVictim
        Public ent As Entity
        Public flightDir As Vector3
        Public hitForceCoef As Double = 1.0
        Public desiredSpeed As Double = 25
        Public done As Boolean = False
        Private startTime As Integer
        Private bPushing As Boolean = True

        Public Sub New(pEnt As Entity)
            ent = pEnt
            startTime = Game.GameTime
        End Sub

        Public Sub tick()
            If done Then Exit Sub
            Dim elapsed As Integer = Game.GameTime - startTime
            If Not Exists(ent) OrElse elapsed > 5000 Then
                done = True
                Exit Sub
            End If
            If bPushing Then
                Dim targetVel As Vector3 = flightDir * CSng(desiredSpeed * hitForceCoef)
                Dim targetSpeed As Single = targetVel.Length()
                If targetSpeed < 0.01F Then
                    bPushing = False
                    Exit Sub
                End If
                Dim dir As Vector3 = targetVel * (1.0F / targetSpeed)
                Dim vel As Vector3 = ent.Velocity
                Dim along As Single = dot(vel, dir)
                ' The push lasts at most 500 ms.
                If along < targetSpeed * 0.95F AndAlso elapsed < 500 Then
                    ent.Velocity = vel + dir * (targetSpeed - along)
                Else
                    bPushing = False
                End If
            ElseIf elapsed > 500 AndAlso (ent.Velocity.Length() < 1.0F OrElse Not isEntInAir(ent)) Then
                done = True
            End If
        End Sub
    End Class

    ' One dispatched army vehicle, its crew and the ped it hunts.
    Public Class THeavyCar
        Public veh As Vehicle
        Public target As Ped
        Public spawnNear As Ped
        Public type As HeavyCarType
        Public crew As New List(Of Ped)
        Public spawnTime As Integer
        Public vehHealth As Integer
        Public retaskMs As Integer
        Public msSinceTask As Double
    End Class

#End Region

#Region "Entity tests"

    Public Function Exists(ent As Entity) As Boolean
        Return ent IsNot Nothing AndAlso [Function].Call(Of Boolean)(Hash.DOES_ENTITY_EXIST, ent)
    End Function

    Public Function blipExists(b As Blip) As Boolean
        Return b IsNot Nothing AndAlso b.Exists()
    End Function

    Public Function isPed(ent As Entity) As Boolean
        Return TypeOf ent Is Ped
    End Function

    Public Function isVehicle(ent As Entity) As Boolean
        Return TypeOf ent Is Vehicle
    End Function

    Public Function isObject(ent As Entity) As Boolean
        Return TypeOf ent Is Prop
    End Function

    Public Function isEntInAir(ent As Entity) As Boolean
        If Not Exists(ent) Then Return False
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_IN_AIR, ent) OrElse
            [Function].Call(Of Single)(Hash.GET_ENTITY_HEIGHT_ABOVE_GROUND, ent) > 2.0F
    End Function

    Public Function GetPedType(p As Ped) As pedType
        If Not Exists(p) Then Return pedType.Other
        Select Case [Function].Call(Of Integer)(Hash.GET_PED_TYPE, p)
            Case 6 : Return pedType.Cop
            Case 27 : Return pedType.SWAT
            Case 29 : Return pedType.Army
        End Select
        Return pedType.Other
    End Function

    ' True when the moving car heads at the ped and is about to reach it.
    Public Function isVehInTheWay(v As Vehicle, p As Ped) As Boolean
        If Not Exists(v) OrElse Not Exists(p) Then Return False
        Dim vel As Vector3 = v.Velocity
        If vel.Length() < 1.0F Then Return False
        Dim toPed As Vector3 = p.Position - v.Position
        Dim reach As Single = v.Model.GetDimensions().Y * 0.5F + 3.0F
        Return toPed.Length() < reach AndAlso dot(Vector3.Normalize(vel), Vector3.Normalize(toPed)) > 0.5F
    End Function

    ' True when target lies ahead of src, within dist in front and dist/2 to either side.
    Public Function isEntityInFront(src As Ped, target As Entity, dist As Double) As Boolean
        If Not Exists(src) OrElse Not Exists(target) Then Return False
        Dim rel As Vector3 = src.GetOffsetFromWorldCoords(target.Position)
        Dim dims As Vector3 = target.Model.GetDimensions()
        Return rel.Y > 0 AndAlso rel.Y <= dist + dims.Y * 0.5 AndAlso
            System.Math.Abs(rel.X) <= dist * 0.5 + dims.X * 0.5 AndAlso System.Math.Abs(rel.Z) <= 2 + dims.Z
    End Function

    ' Any explosion (of any type) within radius in the last moments.
    Public Function realExplosionInArea(pos As Vector3, radius As Double) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, CSng(radius))
    End Function

#End Region

#Region "Geometry"

    Private Const DEG As Double = 180.0 / System.Math.PI

    Private Function dot(a As Vector3, b As Vector3) As Single
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    ' Rotation in degrees (X pitch, Z yaw) to a unit direction; yaw 0 looks north (+Y).
    Public Function RotationToDirection(rot As Vector3) As Vector3
        Dim z As Double = rot.Z / DEG
        Dim x As Double = rot.X / DEG
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * c), CSng(System.Math.Cos(z) * c), CSng(System.Math.Sin(x)))
    End Function

    ' Game heading (0 = north, counter-clockwise, 0..360) of a direction.
    Public Function directionToHeading(dir As Vector3) As Double
        Dim h As Double = System.Math.Atan2(-dir.X, dir.Y) * DEG
        If h < 0 Then h += 360
        Return h
    End Function

    Public Function HeadingToDirection(h As Double) As Vector3
        Dim r As Double = h / DEG
        Return New Vector3(CSng(-System.Math.Sin(r)), CSng(System.Math.Cos(r)), 0)
    End Function

    ' Direction to a rotation (X pitch, Y roll, Z yaw in degrees).
    Public Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        Dim flat As Double = System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)
        Dim pitch As Double = System.Math.Atan2(dir.Z, flat) * DEG
        Dim yaw As Double = System.Math.Atan2(-dir.X, dir.Y) * DEG
        Return New Vector3(CSng(pitch), CSng(roll), CSng(yaw))
    End Function

    ' Signed difference h1 - h2 in -180..180.
    Public Function headingDiff(h1 As Double, h2 As Double) As Double
        Dim d As Double = (h1 - h2) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function

    Public Function getDistance2D(a As Vector3, b As Vector3) As Double
        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Return System.Math.Sqrt(dx * dx + dy * dy)
    End Function

    ' The ground point below pos.
    Public Function getGroundPos(pos As Vector3) As Vector3
        Return New Vector3(pos.X, pos.Y, World.GetGroundHeight(pos))
    End Function

    ' A temporary spawn spot offset (x, y) from the player; callers move the entity afterwards.
    Public Function getCreationPos(x As Double, y As Double) As Vector3
        Return Game.Player.Character.Position + New Vector3(CSng(x), CSng(y), 0)
    End Function

    ' Screen position as fractions of the screen (0..1).
    Public Function Convert3dTo2d(pos As Vector3) As Vector2
        Dim p As Point = UI.WorldToScreen(pos)
        Dim x As Double = p.X / UI.WIDTH
        Dim y As Double = p.Y / UI.HEIGHT
        If bUseCustomScreenCoef Then
            x *= screenWidthCoef
            y *= screenHeightCoef
        End If
        Return New Vector2(CSng(x), CSng(y))
    End Function

    ' Sorts in place by distance to pos, nearest first (farthest first when bNearestFirst is False).
    Public Sub orderListByDistance(l As List(Of Entity), pos As Vector3, bNearestFirst As Boolean)
        l.Sort(Function(a, b)
                   Dim c As Integer = a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos))
                   Return If(bNearestFirst, c, -c)
               End Function)
    End Sub

    ' Scale for forces by kind and size: peds 1, vehicles and props by their model's volume.
    Public Function getMassCoef(ent As Entity) As Double
        If Not Exists(ent) OrElse isPed(ent) Then Return 1.0
        Dim d As Vector3 = ent.Model.GetDimensions()
        Dim volume As Double = d.X * d.Y * d.Z
        If isVehicle(ent) Then Return System.Math.Max(0.5, System.Math.Min(3.0, volume / 12.0))
        Return System.Math.Max(0.2, System.Math.Min(2.0, volume / 12.0))
    End Function

#End Region

#Region "Search and targeting"

    ' First entity hit on the way from pFrom toward pTo, no further than maxDist.
    Public Function getTargetedDistEntity(pFrom As Vector3, pTo As Vector3, maxDist As Double, ignore As Entity, flags As Integer) As Entity
        Dim dir As Vector3 = pTo - pFrom
        If dir.Length() > maxDist Then pTo = pFrom + Vector3.Normalize(dir) * CSng(maxDist)
        Dim opt As IntersectOptions = If(flags = 0, IntersectOptions.Everything, CType(flags, IntersectOptions))
        Dim res As RaycastResult = World.RaycastCapsule(pFrom, pTo, 0.25F, opt, ignore)
        If res.DitHitEntity AndAlso Exists(res.HitEntity) Then Return res.HitEntity
        Return Nothing
    End Function

    Private entitiesAround As New List(Of Entity)

    ' Refreshes the entities that getTargetedEntity searches: peds and vehicles, and props.
    Public Sub reloadEntitiesAround(center As Ped, radius As Double, bPedsAndVehicles As Boolean, bProps As Boolean)
        entitiesAround.Clear()
        If Not Exists(center) Then Exit Sub
        If bPedsAndVehicles Then
            entitiesAround.AddRange(World.GetNearbyPeds(center, CSng(radius)))
            entitiesAround.AddRange(World.GetNearbyVehicles(center, CSng(radius)))
        End If
        If bProps Then entitiesAround.AddRange(World.GetNearbyProps(center.Position, CSng(radius)))
    End Sub

    ' Of the cached entities within radius of origin (the player's ped when Nothing), the one
    ' closest to the camera's line of sight, in front of the camera.
    Public Function getTargetedEntity(origin As Entity, radius As Double, bPeds As Boolean, bVehicles As Boolean, bProps As Boolean, exclude As List(Of Integer)) As Entity
        If origin Is Nothing Then origin = Game.Player.Character
        If Not Exists(origin) Then Return Nothing
        Dim camPos As Vector3 = GameplayCamera.Position
        Dim camDir As Vector3 = GameplayCamera.Direction
        Dim best As Entity = Nothing
        Dim bestDist As Double = Double.MaxValue
        For Each e As Entity In entitiesAround
            If Not Exists(e) OrElse e.Handle = origin.Handle Then Continue For
            If exclude IsNot Nothing AndAlso exclude.Contains(e.Handle) Then Continue For
            If Not ((bPeds AndAlso isPed(e)) OrElse (bVehicles AndAlso isVehicle(e)) OrElse (bProps AndAlso isObject(e))) Then Continue For
            If e.Position.DistanceTo(origin.Position) > radius Then Continue For
            Dim toEnt As Vector3 = e.Position - camPos
            Dim along As Single = dot(toEnt, camDir)
            If along <= 0 Then Continue For
            Dim off As Double = (toEnt - camDir * along).Length()
            If off < bestDist Then
                bestDist = off
                best = e
            End If
        Next
        Return best
    End Function

    ' Nearest vehicle within radius, other than the one ignore sits in.
    Public Function getClosestVehicle(ignore As Ped, pos As Vector3, radius As Double) As Vehicle
        Dim ignoreVeh As Vehicle = Nothing
        If Exists(ignore) Then ignoreVeh = ignore.CurrentVehicle
        Dim best As Vehicle = Nothing
        For Each v As Vehicle In World.GetNearbyVehicles(pos, CSng(radius))
            If Not Exists(v) OrElse (Exists(ignoreVeh) AndAlso v.Handle = ignoreVeh.Handle) Then Continue For
            If best Is Nothing OrElse v.Position.DistanceTo(pos) < best.Position.DistanceTo(pos) Then best = v
        Next
        Return best
    End Function

    Public Function getClosestPed(ignore As Ped, pos As Vector3, radius As Double) As Ped
        Dim best As Ped = Nothing
        For Each p As Ped In World.GetNearbyPeds(pos, CSng(radius))
            If Not Exists(p) OrElse (ignore IsNot Nothing AndAlso p.Handle = ignore.Handle) Then Continue For
            If best Is Nothing OrElse p.Position.DistanceTo(pos) < best.Position.DistanceTo(pos) Then best = p
        Next
        Return best
    End Function

    ' Nearest prop of the model within radius; attached props only when bIncludeAttached.
    Public Function getClosestProp(model As Integer, pos As Vector3, radius As Double, bIncludeAttached As Boolean) As Prop
        Dim best As Prop = Nothing
        For Each p As Prop In World.GetNearbyProps(pos, CSng(radius))
            If Not Exists(p) OrElse p.Model.Hash <> model Then Continue For
            If Not bIncludeAttached AndAlso p.IsAttached() Then Continue For
            If best Is Nothing OrElse p.Position.DistanceTo(pos) < best.Position.DistanceTo(pos) Then best = p
        Next
        Return best
    End Function

    ' The vehicle a ped sits in, or the vehicle the entity is attached to.
    Public Function getPedVehicle(e As Entity) As Vehicle
        If Not Exists(e) Then Return Nothing
        If isPed(e) AndAlso Exists(CType(e, Ped).CurrentVehicle) Then Return CType(e, Ped).CurrentVehicle
        If e.IsAttached() Then
            Dim att As Entity = e.GetEntityAttachedTo()
            If isVehicle(att) AndAlso Exists(att) Then Return CType(att, Vehicle)
        End If
        Return Nothing
    End Function

    ' The seat the ped sits on; Any when it is not found.
    Public Function getPedSeat(p As Ped) As VehicleSeat
        If Exists(p) Then
            Dim v As Vehicle = p.CurrentVehicle
            If Exists(v) Then
                For i As Integer = -1 To 15
                    Dim occ As Ped = v.GetPedOnSeat(CType(i, VehicleSeat))
                    If Exists(occ) AndAlso occ.Handle = p.Handle Then Return CType(i, VehicleSeat)
                Next
            End If
        End If
        Return VehicleSeat.Any
    End Function

#End Region

#Region "Peds, entities and creation"

    Private avoidRagdollUntil As New Dictionary(Of Integer, Tuple(Of Ped, Integer))

    Public Sub setPedToRagdoll(p As Ped, minMs As Double, maxMs As Double, type As Double, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.SET_PED_TO_RAGDOLL, p, CInt(minMs), CInt(maxMs), CInt(type), b1, b2, b3)
    End Sub

    Public Sub allowRagdoll(p As Ped)
        If Not Exists(p) Then Exit Sub
        avoidRagdollUntil.Remove(p.Handle)
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, p, True)
    End Sub

    ' Keeps the ped from ragdolling for ms (for good when bPermanent).
    Public Sub avoidRagdoll(p As Ped, ms As Integer, Optional bPermanent As Boolean = False)
        If Not Exists(p) Then Exit Sub
        Dim untilTime As Integer = If(bPermanent, Integer.MaxValue, Game.GameTime + ms)
        avoidRagdollUntil(p.Handle) = Tuple.Create(p, untilTime)
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, p, False)
    End Sub

    ' Per tick: keeps avoidRagdoll in force and lets peds ragdoll again once their time is over.
    Public Sub avoidRagdollTick()
        For Each h As Integer In avoidRagdollUntil.Keys.ToList()
            Dim entry As Tuple(Of Ped, Integer) = avoidRagdollUntil(h)
            If Not Exists(entry.Item1) Then
                avoidRagdollUntil.Remove(h)
            ElseIf Game.GameTime >= entry.Item2 Then
                avoidRagdollUntil.Remove(h)
                [Function].Call(Hash.SET_PED_CAN_RAGDOLL, entry.Item1, True)
            Else
                [Function].Call(Hash.SET_PED_CAN_RAGDOLL, entry.Item1, False)
            End If
        Next
    End Sub

    Public Sub damagePed(p As Ped, amount As Double, armourFirst As Boolean)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.APPLY_DAMAGE_TO_PED, p, CInt(amount), armourFirst)
    End Sub

    ' Damage is tuned for a 200-health ped; tougher targets take it in proportion.
    Public Function targetDamCoef(e As Entity) As Double
        If Not Exists(e) Then Return 1.0
        Return System.Math.Max(1.0, e.MaxHealth / 200.0)
    End Function

    Public Sub applyPedBloogDamage(p As Ped, pack As String)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.APPLY_PED_DAMAGE_PACK, p, pack, 0.0F, 1.0F)
    End Sub

    Public Sub setCollision(e As Entity, bOn As Boolean, bKeepPhysics As Boolean)
        If Not Exists(e) Then Exit Sub
        [Function].Call(Hash.SET_ENTITY_COLLISION, e, bOn, bKeepPhysics)
    End Sub

    Public Sub setEntityProofs(e As Entity, bullet As Boolean, fire As Boolean, explosion As Boolean, collision As Boolean, melee As Boolean, p6 As Boolean, p7 As Boolean, drown As Boolean)
        If Not Exists(e) Then Exit Sub
        [Function].Call(Hash.SET_ENTITY_PROOFS, e, bullet, fire, explosion, collision, melee, p6, p7, drown)
    End Sub

    Public Sub setEntityMass(e As Entity, mass As Double)
        If Not Exists(e) Then Exit Sub
        [Function].Call(Hash.SET_OBJECT_PHYSICS_PARAMS, e, CSng(mass), -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F)
    End Sub

    Public Sub attachEntToEnt(e As Entity, target As Entity, vertexIndex As Integer, boneIndex As Integer, off As Vector3, rot As Vector3,
                              p9 As Boolean, softPinning As Boolean, collision As Boolean, isPed As Boolean, fixedRot As Boolean)
        If Not Exists(e) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY, e, target, boneIndex, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z,
                        p9, softPinning, collision, isPed, vertexIndex, fixedRot)
    End Sub

    Public Sub attachEntToEntPhysically(e As Entity, target As Entity, bone1 As Integer, bone2 As Integer, off1 As Vector3, off2 As Vector3, rot As Vector3,
                                        fixedRot As Boolean, breakForce As Double, p15 As Boolean, collision As Boolean, teleport As Boolean, p18 As Integer)
        If Not Exists(e) OrElse Not Exists(target) Then Exit Sub
        [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, e, target, bone1, bone2, off1.X, off1.Y, off1.Z, off2.X, off2.Y, off2.Z,
                        rot.X, rot.Y, rot.Z, CSng(breakForce), fixedRot, p15, collision, teleport, p18)
    End Sub

    Public Function getPedBoneIndex(p As Ped, boneId As Integer) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_PED_BONE_INDEX, p, boneId)
    End Function

    ' Everyone in the vehicle but exceptPed leaves it and is ragdolled; w, when given, is handed
    ' to them.
    Public Sub evadePassengers(v As Vehicle, exceptPed As Ped, w As WeaponHash)
        If Not Exists(v) Then Exit Sub
        For Each p As Ped In World.GetNearbyPeds(v.Position, 15)
            If Not Exists(p) OrElse (exceptPed IsNot Nothing AndAlso p.Handle = exceptPed.Handle) Then Continue For
            Dim pv As Vehicle = p.CurrentVehicle
            If Not Exists(pv) OrElse pv.Handle <> v.Handle Then Continue For
            [Function].Call(Hash.TASK_LEAVE_VEHICLE, p, v, 4160)
            If w <> 0 Then p.Weapons.Give(w, 100, True, True)
            allowRagdoll(p)
            setPedToRagdoll(p, 2000, 3000, 0, True, True, False)
        Next
    End Sub

    Public Sub disablePedAmbAnims(p As Ped)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, p, False)
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, p, False)
    End Sub

    Public Sub enablePedAmbAnims(p As Ped)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, p, True)
        [Function].Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, p, True)
    End Sub

    ' Clothes per model hash: 12 components (drawable, texture, palette) and 8 props (index, texture).
    Private storedClothes As New Dictionary(Of Integer, Integer())

    Public Sub storeUserClothes(p As Ped, modelHash As Integer)
        If Not Exists(p) Then Exit Sub
        Dim c(12 * 3 + 8 * 2 - 1) As Integer
        For i As Integer = 0 To 11
            c(i * 3) = [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, p, i)
            c(i * 3 + 1) = [Function].Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, p, i)
            c(i * 3 + 2) = [Function].Call(Of Integer)(Hash.GET_PED_PALETTE_VARIATION, p, i)
        Next
        For i As Integer = 0 To 7
            c(36 + i * 2) = [Function].Call(Of Integer)(Hash.GET_PED_PROP_INDEX, p, i)
            c(36 + i * 2 + 1) = [Function].Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, p, i)
        Next
        storedClothes(modelHash) = c
    End Sub

    Public Sub restoreUserClothes(p As Ped, modelHash As Integer)
        If Not Exists(p) OrElse Not storedClothes.ContainsKey(modelHash) Then Exit Sub
        Dim c As Integer() = storedClothes(modelHash)
        For i As Integer = 0 To 11
            [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, p, i, c(i * 3), c(i * 3 + 1), c(i * 3 + 2))
        Next
        For i As Integer = 0 To 7
            If c(36 + i * 2) < 0 Then
                [Function].Call(Hash.CLEAR_PED_PROP, p, i)
            Else
                [Function].Call(Hash.SET_PED_PROP_INDEX, p, i, c(36 + i * 2), c(36 + i * 2 + 1), True)
            End If
        Next
    End Sub

    ' Weapons per model hash, as (weapon hash, ammo), checked against a list of common weapons.
    Private ReadOnly weaponNames As String() = {"WEAPON_KNIFE", "WEAPON_BAT", "WEAPON_PISTOL", "WEAPON_COMBATPISTOL",
        "WEAPON_MICROSMG", "WEAPON_SMG", "WEAPON_ASSAULTRIFLE", "WEAPON_CARBINERIFLE", "WEAPON_MG",
        "WEAPON_PUMPSHOTGUN", "WEAPON_SNIPERRIFLE", "WEAPON_RPG", "WEAPON_GRENADE", "WEAPON_STICKYBOMB"}
    Private storedWeapons As New Dictionary(Of Integer, List(Of Integer()))

    Public Sub storePedWeapons(p As Ped, modelHash As Integer)
        If Not Exists(p) Then Exit Sub
        Dim l As New List(Of Integer())
        For Each n As String In weaponNames
            Dim h As Integer = getHashKey(n)
            If [Function].Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, p, h, False) Then
                l.Add(New Integer() {h, [Function].Call(Of Integer)(Hash.GET_AMMO_IN_PED_WEAPON, p, h)})
            End If
        Next
        storedWeapons(modelHash) = l
    End Sub

    Public Sub restorePedWeapons(p As Ped, modelHash As Integer)
        If Not Exists(p) OrElse Not storedWeapons.ContainsKey(modelHash) Then Exit Sub
        [Function].Call(Hash.REMOVE_ALL_PED_WEAPONS, p, True)
        For Each w As Integer() In storedWeapons(modelHash)
            [Function].Call(Hash.GIVE_WEAPON_TO_PED, p, w(0), w(1), False, False)
        Next
    End Sub

    ' Per ped: last X, Y, metres walked on the ground, left and right steps counted.
    Private stepState As New Dictionary(Of Integer, Double())
    Private Const STRIDE As Double = 2.4

    ' True on the call where that foot lands: one stride (a left and a right step) per 2.4 m
    ' walked on the ground, the right foot half a stride after the left.
    Public Function pedStep(p As Ped, leftFoot As Boolean) As Boolean
        If Not Exists(p) Then Return False
        Dim pos As Vector3 = p.Position
        Dim s As Double() = Nothing
        If Not stepState.TryGetValue(p.Handle, s) Then
            s = New Double() {pos.X, pos.Y, 0, 0, 0}
            stepState(p.Handle) = s
        End If
        Dim moved As Double = System.Math.Sqrt((pos.X - s(0)) ^ 2 + (pos.Y - s(1)) ^ 2)
        s(0) = pos.X
        s(1) = pos.Y
        ' Jumps, flights and teleports take no steps.
        If moved < 5 AndAlso Not p.IsRagdoll AndAlso Not isEntInAir(p) Then s(2) += moved
        Dim n As Double = System.Math.Floor(s(2) / STRIDE + If(leftFoot, 0, 0.5))
        Dim i As Integer = If(leftFoot, 3, 4)
        If n > s(i) Then
            s(i) = n
            Return True
        End If
        Return False
    End Function

    ' bOnline: the host creates entities the same way online.
    Public Function createProp(hash As Integer, pos As Vector3, dynamic As Boolean, placeOnGround As Boolean, bOnline As Boolean) As Prop
        Return World.CreateProp(New Model(hash), pos, dynamic, placeOnGround)
    End Function

    Public Function createVehicle(hash As Integer, pos As Vector3, heading As Double, bMission As Boolean, bOnline As Boolean) As Vehicle
        Return World.CreateVehicle(New Model(hash), pos, CSng(heading))
    End Function

    Public Function getHashKey(s As String) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_HASH_KEY, s)
    End Function

#End Region

#Region "Animation"

    Private lastAnimPlay As Integer = Integer.MinValue / 2

    Public Sub anim_playPedAnim(p As Ped, dict As String, anim As String, blend As Double, flags As animFlags, bLockPos As Boolean)
        If Not Exists(p) Then Exit Sub
        If Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) Then [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
        [Function].Call(Hash.TASK_PLAY_ANIM, p, dict, anim, CSng(blend), CSng(-blend), -1, CInt(flags), 0.0F, bLockPos, bLockPos, bLockPos)
        lastAnimPlay = Game.GameTime
    End Sub

    ' Loads the dictionary first (up to 1 s), plays, and plays once more if the clip did not start.
    Public Sub anim_playPedAnimSecure(p As Ped, dict As String, anim As String, blend As Double, flags As animFlags, bLockPos As Boolean)
        If Not Exists(p) Then Exit Sub
        Dim t As Integer = Game.GameTime
        [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
        Do While Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) AndAlso Game.GameTime - t < 1000
            Script.Wait(0)
        Loop
        anim_playPedAnim(p, dict, anim, blend, flags, bLockPos)
        Script.Wait(0)
        If Exists(p) AndAlso Not anim_isPlayingPedAnim(p, dict, anim, 1) Then anim_playPedAnim(p, dict, anim, blend, flags, bLockPos)
    End Sub

    ' True while the clip plays with its phase below maxPhase (1 = at any phase).
    Public Function anim_isPlayingPedAnim(p As Ped, dict As String, anim As String, maxPhase As Double) As Boolean
        If Not Exists(p) OrElse Not [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, p, dict, anim, 3) Then Return False
        Return maxPhase >= 1 OrElse [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, p, dict, anim) < maxPhase
    End Function

    ' Phase 0..1 of the clip, -1 when it does not play.
    Public Function anim_getAnimTime(p As Ped, dict As String, anim As String) As Double
        If Not anim_isPlayingPedAnim(p, dict, anim, 1) Then Return -1
        Return [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, p, dict, anim)
    End Function

    Public Sub anim_setAnimTime(p As Ped, dict As String, anim As String, phase As Double)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, p, dict, anim, CSng(phase))
    End Sub

    Public Sub anim_setAnimSpeed(p As Ped, dict As String, anim As String, speed As Double)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.SET_ENTITY_ANIM_SPEED, p, dict, anim, CSng(speed))
    End Sub

    Public Sub anim_stopPedAnim(p As Ped, dict As String, anim As String, blendOut As Double)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.STOP_ANIM_TASK, p, dict, anim, CSng(blendOut))
    End Sub

    ' Milliseconds since the last anim_playPedAnim.
    Public Function timeSinceLastAnimPlay() As Double
        Return CDbl(Game.GameTime) - lastAnimPlay
    End Function

#End Region

#Region "Sound and effects"

    ' id -1 plays a one-shot sound.
    Public Sub playSoundFromEntity(id As Integer, name As String, e As Entity, soundSet As String)
        If Not Exists(e) Then Exit Sub
        [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, id, name, e, soundSet, False, 0)
    End Sub

    Public Sub playSoundFromCoord(id As Integer, name As String, pos As Vector3, soundSet As String)
        [Function].Call(Hash.PLAY_SOUND_FROM_COORD, id, name, pos.X, pos.Y, pos.Z, soundSet, False, 0, False)
    End Sub

    Public Sub getSoundID(ByRef id As Integer)
        id = [Function].Call(Of Integer)(Hash.GET_SOUND_ID)
    End Sub

    ' Stops the sound; the id stays valid for the next play.
    Public Sub stopSound(id As Integer)
        If id = -1 Then Exit Sub
        [Function].Call(Hash.STOP_SOUND, id)
    End Sub

    Private bBassInit As Boolean = False
    Private sounds3D As New List(Of T3DSoundPlayer)

    ' The game is right-handed and BASS left-handed: positions pass as they are and the listener's
    ' "top" points down, which keeps left and right where they belong.
    Private Function toBass(v As Vector3) As BASS_3DVECTOR
        Return New BASS_3DVECTOR(v.X, v.Y, v.Z)
    End Function

    ' Plays a sound file (a path as the caller gives it) at pos; a player's own sound follows the
    ' listener. With no file or no working BASS the result's isPlaying() is False.
    Public Function play3DSound(file As String, pos As Vector3, bLoop As Boolean, isPlayer As Boolean) As T3DSoundPlayer
        Dim sp As New T3DSoundPlayer With {.isPlayer = isPlayer}
        Try
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return sp
            If Not bBassInit Then
                bBassInit = True
                Bass.BASS_Init(-1, 44100, BASSInit.BASS_DEVICE_3D, IntPtr.Zero)
            End If
            Dim flags As BASSFlag = BASSFlag.BASS_SAMPLE_3D Or BASSFlag.BASS_SAMPLE_MONO
            If bLoop Then flags = flags Or BASSFlag.BASS_SAMPLE_LOOP
            sp.channel = Bass.BASS_StreamCreateFile(file, 0, 0, flags)
            If sp.channel = 0 Then Return sp
            Bass.BASS_ChannelSet3DPosition(sp.channel, toBass(pos), Nothing, Nothing)
            Bass.BASS_Apply3D()
            If Not Bass.BASS_ChannelPlay(sp.channel, False) Then
                sp.stopPlay()
                Return sp
            End If
            sounds3D.Add(sp)
        Catch
            sp.channel = 0
        End Try
        Return sp
    End Function

    ' Per tick: moves the listener, keeps player sounds on it and frees finished sounds.
    Public Sub update3DSoundPos(listener As Vector3)
        If Not bBassInit Then Exit Sub
        Try
            For i As Integer = sounds3D.Count - 1 To 0 Step -1
                Dim sp As T3DSoundPlayer = sounds3D(i)
                If Not sp.isPlaying() Then
                    sp.stopPlay()
                    sounds3D.RemoveAt(i)
                ElseIf sp.isPlayer Then
                    Bass.BASS_ChannelSet3DPosition(sp.channel, toBass(listener), Nothing, Nothing)
                End If
            Next
            Bass.BASS_Set3DPosition(toBass(listener), Nothing, toBass(GameplayCamera.Direction), New BASS_3DVECTOR(0, 0, -1))
            Bass.BASS_Apply3D()
        Catch
        End Try
    End Sub

    Public Sub playScream(p As Ped)
        If Not Exists(p) Then Exit Sub
        [Function].Call(Hash.PLAY_PAIN, p, 8, 0, 0)
    End Sub

    Private Sub usePtfxAsset(asset As String)
        If Not [Function].Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, asset) Then [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
        [Function].Call(Hash._SET_PTFX_ASSET_NEXT_CALL, asset)
    End Sub

    Public Sub ptfx_requestAsset(asset As String)
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub

    Public Sub ptfx_triggerOnEntity(e As Entity, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double)
        If Not Exists(e) Then Exit Sub
        usePtfxAsset(asset)
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fx, e, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Sub

    Public Sub ptfx_triggerOnPedBone(p As Entity, boneId As Integer, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double)
        If Not Exists(p) Then Exit Sub
        usePtfxAsset(asset)
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fx, p, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, boneId, CSng(scale), False, False, False)
    End Sub

    ' Starts a looped effect; the handle is for ptfx_stop.
    Public Function ptfx_startOnEntity(e As Entity, fx As String, asset As String, off As Vector3, rot As Vector3, scale As Double) As Integer
        If Not Exists(e) Then Return 0
        usePtfxAsset(asset)
        Return [Function].Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, fx, e, off.X, off.Y, off.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Function

    Public Sub ptfx_stop(handle As Integer)
        [Function].Call(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
    End Sub

    ' An owned explosion when owner exists, a plain one otherwise.
    Public Sub addExplosion(pos As Vector3, t As TExplosionType, dmgScale As Double, camShake As Double, audible As Boolean, invisible As Boolean, owner As Ped)
        If Exists(owner) Then
            [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(t), CSng(dmgScale), audible, invisible, CSng(camShake))
        Else
            [Function].Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(t), CSng(dmgScale), audible, invisible, CSng(camShake))
        End If
    End Sub

    ' A decal lying on the ground at pos.
    Public Sub addDecal(pos As Vector3, t As TDecalTypes, w As Double, h As Double, timeout As Double, alpha As Double, r As Double, g As Double, b As Double)
        [Function].Call(Hash.ADD_DECAL, CInt(t), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F,
                        CSng(w), CSng(h), CSng(r), CSng(g), CSng(b), CSng(alpha), CSng(timeout), False, False, False)
    End Sub

    ' p4 has no counterpart in the native.
    Public Sub fireSingleBullet(pFrom As Vector3, pTo As Vector3, owner As Ped, dmg As Integer, speed As Integer, weapon As Integer,
                                p7 As Boolean, audible As Boolean, invisible As Boolean, p4 As Boolean)
        Dim o As InputArgument = 0
        If Exists(owner) Then o = owner
        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, pFrom.X, pFrom.Y, pFrom.Z, pTo.X, pTo.Y, pTo.Z, dmg, p7, weapon, o, audible, invisible, CSng(speed))
    End Sub

#End Region

#Region "Heavy vehicles"

    ' Height of army helicopters above their target.
    Public heavyHeliDistFronGround As Double = 30
    Private heavyCars As New List(Of THeavyCar)

    ' Sends an army vehicle of the type, with crew, after target. It appears spawnDelayMs later
    ' near the ped `near`; vehHealth -1 keeps the model's health; the crew is re-tasked every
    ' retaskMs.
    Public Sub dispatchHeavyCar(target As Ped, near As Ped, type As HeavyCarType, spawnDelayMs As Integer, vehHealth As Integer, retaskMs As Integer)
        If Not Exists(target) Then Exit Sub
        heavyCars.Add(New THeavyCar With {.target = target, .spawnNear = near, .type = type, .spawnTime = Game.GameTime + spawnDelayMs,
                                          .vehHealth = vehHealth, .retaskMs = retaskMs})
    End Sub

    Private Sub loadModel(m As Model)
        m.Request()
        Dim t As Integer = Game.GameTime
        Do While Not [Function].Call(Of Boolean)(Hash.HAS_MODEL_LOADED, m.Hash) AndAlso Game.GameTime - t < 1000
            Script.Wait(0)
        Loop
    End Sub

    Private Sub spawnHeavyCar(c As THeavyCar)
        Dim names As String() = {"insurgent", "rhino", "valkyrie", "savage", "buzzard"}
        Dim crewCounts As Integer() = {3, 1, 3, 2, 3}
        Dim mdl As New Model(names(c.type))
        Dim basePos As Vector3 = If(Exists(c.spawnNear), c.spawnNear.Position, c.target.Position)
        Dim pos As Vector3
        If mdl.IsHelicopter Then
            pos = getGroundPos(basePos.Around(200) + Vector3.WorldUp * 100) + Vector3.WorldUp * CSng(heavyHeliDistFronGround + 50)
        Else
            pos = World.GetNextPositionOnStreet(basePos.Around(150))
        End If
        loadModel(mdl)
        c.veh = World.CreateVehicle(mdl, pos, CSng(directionToHeading(c.target.Position - pos)))
        If Not Exists(c.veh) Then Exit Sub
        If c.vehHealth > 0 Then c.veh.Health = c.vehHealth
        If mdl.IsHelicopter Then c.veh.EngineRunning = True
        Dim crewModel As New Model("s_m_y_marine_01")
        loadModel(crewModel)
        For seat As Integer = -1 To crewCounts(c.type) - 2
            Dim p As Ped = [Function].Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, c.veh, 29, crewModel.Hash, seat, False, True)
            If Not Exists(p) Then Continue For
            [Function].Call(Hash.GIVE_WEAPON_TO_PED, p, getHashKey("WEAPON_CARBINERIFLE"), 1000, False, True)
            p.AlwaysKeepTask = True
            c.crew.Add(p)
        Next
        taskHeavyCar(c)
    End Sub

    ' The driver chases (helicopters from heavyHeliDistFronGround above; the tank fights from its
    ' seat), the others attack the target.
    Private Sub taskHeavyCar(c As THeavyCar)
        c.msSinceTask = 0
        For i As Integer = 0 To c.crew.Count - 1
            Dim p As Ped = c.crew(i)
            If Not Exists(p) OrElse p.IsDead Then Continue For
            If i = 0 AndAlso c.veh.Model.IsHelicopter Then
                [Function].Call(Hash.TASK_HELI_CHASE, p, c.target, 0.0F, 0.0F, CSng(heavyHeliDistFronGround))
            ElseIf i = 0 AndAlso c.type <> HeavyCarType.tank Then
                [Function].Call(Hash.TASK_VEHICLE_CHASE, p, c.target)
            Else
                [Function].Call(Hash.TASK_COMBAT_PED, p, c.target, 0, 16)
            End If
        Next
    End Sub

    Private Sub releaseHeavyCar(c As THeavyCar)
        For Each p As Ped In c.crew
            If Exists(p) Then p.MarkAsNoLongerNeeded()
        Next
        If Exists(c.veh) Then c.veh.MarkAsNoLongerNeeded()
        heavyCars.Remove(c)
    End Sub

    ' Per tick: spawns the due vehicles, re-tasks the crews and lets go of dead, far or lost ones
    ' (clearHeavyEnemy lets go of those whose target died).
    Public Sub heavyCarsTick(tickMs As Double)
        For i As Integer = heavyCars.Count - 1 To 0 Step -1
            Dim c As THeavyCar = heavyCars(i)
            If Not Exists(c.target) Then
                releaseHeavyCar(c)
                Continue For
            End If
            If c.veh Is Nothing Then
                If Game.GameTime < c.spawnTime Then Continue For
                spawnHeavyCar(c)
                If Not Exists(c.veh) Then releaseHeavyCar(c)
                Continue For
            End If
            If Not Exists(c.veh) OrElse c.veh.IsDead OrElse Not c.crew.Any(Function(p) Exists(p) AndAlso p.IsAlive) OrElse
                    c.veh.Position.DistanceTo(c.target.Position) > 1000 Then
                releaseHeavyCar(c)
                Continue For
            End If
            c.msSinceTask += tickMs
            If c.msSinceTask >= c.retaskMs Then taskHeavyCar(c)
        Next
    End Sub

    ' The entries hunting target (all of them for Nothing).
    Public Function getHeavyCarsList(target As Ped) As List(Of THeavyCar)
        If target Is Nothing Then Return New List(Of THeavyCar)(heavyCars)
        Return heavyCars.Where(Function(c) c.target IsNot Nothing AndAlso c.target.Handle = target.Handle).ToList()
    End Function

    ' Stops and lets go of the vehicles hunting p.
    Public Sub clearHeavyEnemy(p As Ped)
        If p Is Nothing Then Exit Sub
        For Each c As THeavyCar In getHeavyCarsList(p)
            For Each crewPed As Ped In c.crew
                If Exists(crewPed) Then crewPed.Task.ClearAll()
            Next
            releaseHeavyCar(c)
        Next
    End Sub

#End Region

#Region "Input, menu, screen and timing"

    Public Function isButtonPressed(c As controls) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(c)) OrElse
            [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c))
    End Function

    Public Function _iskeyPressed(k As Keys) As Boolean
        Return Game.IsKeyPressed(k)
    End Function

    ' Keyboard and mouse count as input 2; a pad does not.
    Public Function usingController() As Boolean
        Return Not [Function].Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function

    ' Phone (27) and phone navigation (172-177) controls, off while the menu is open.
    Private ReadOnly menuControls As Integer() = {27, 172, 173, 174, 175, 176, 177}

    Public Sub toggleMenuControl(enable As Boolean)
        For Each c As Integer In menuControls
            If enable Then
                [Function].Call(Hash.ENABLE_CONTROL_ACTION, 0, c, True)
            Else
                [Function].Call(Hash.DISABLE_CONTROL_ACTION, 0, c, True)
            End If
        Next
    End Sub

    ' The file name (without extension) of the script assembly this module is compiled into.
    Public Function getScriptname() As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        If String.IsNullOrEmpty(asm.Location) Then Return asm.GetName().Name
        Return Path.GetFileNameWithoutExtension(asm.Location)
    End Function

    ' Frame time against a 60 fps frame (2 at 30 fps), for per-tick forces.
    Public Function getFPSCoef() As Double
        Dim t As Single = Game.LastFrameTime
        If t <= 0 Then Return 1.0
        Return t * 60.0
    End Function

    ' The same ratio, never below 1, for time limits that must stretch when frames are slow.
    Public Function getTimeCoef() As Double
        Return System.Math.Max(1.0, getFPSCoef())
    End Function

    Private screenHeightCoef As Double = 1.0
    Private screenWidthCoef As Double = 1.0
    Private bUseCustomScreenCoef As Boolean = False

    Public Function getScreenHeightCoef() As Double
        Return screenHeightCoef
    End Function

    Public Function getScreenwidthCoef() As Double
        Return screenWidthCoef
    End Function

    Public Sub setScreenHeightCoef(c As Double)
        screenHeightCoef = c
    End Sub

    Public Sub setScreenWidthCoef(c As Double)
        screenWidthCoef = c
    End Sub

    Public Sub setbUseCustomScreenCoef(b As Boolean)
        bUseCustomScreenCoef = b
    End Sub

    Public Sub clearDoneVictims(l As List(Of TVictim))
        l.RemoveAll(Function(v) v Is Nothing OrElse v.done)
    End Sub

#End Region

End Module
