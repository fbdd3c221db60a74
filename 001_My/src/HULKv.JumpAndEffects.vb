' Drives the hulk ped's leap, plus a hidden anchor prop and several short-lived helper records.
' jump picks a launch direction and, for a target entity or position, a raised peak point BCAAA
' and a landing point CCAA1; it can play a crouch, then adds launch velocity and stores a per-call
' force in kg. jumpTick decays kg each call and either applies it or, while a target entity gs
' exists, steers the ped toward BCAAA (jy = 0) and then CCAA1 (jy = 1), finishing at jy = 3.
' increaseJump sets B20AA, which jumpTick reads and then clears, so a held jump keeps the kf
' window open. The nested record classes add themselves to shared lists when constructed, and
' their tick methods remove them again on timeout, completion or error.
Imports GTA
Imports GTA.Native

Partial Public Class HULKv
    Inherits GTA.Script

    Partial Private Class THulk

        ''' <summary>
        ''' Creates the hidden prop only when B7AAA does not exist yet, placed at getCreationPos(15,
        ''' 15), with a small explosion at a random point within 1 unit of it. The Wait(0) calls
        ''' yield one frame after creation and after the explosion.
        ''' </summary>
        Private Sub createAnchorProp()
            If Not Exists(B7AAA) Then
                Dim mdl As GTA.Model = New GTA.Model(148511758)
                mdl.Request()
                B7AAA = GTA.World.CreateProp(mdl, getCreationPos(15.0#, 15.0#), False, False)
                GTA.Script.Wait(0)
                If Exists(B7AAA) Then
                    B7AAA.IsVisible = False
                    Dim explPos As GTA.Math.Vector3 = B7AAA.Position.Around(1.0F)
                    Native.Function.Call(Hash.ADD_EXPLOSION, explPos.X, explPos.Y, explPos.Z, 7, 0.1, 0, 1, 0)
                    GTA.Script.Wait(0)
                End If
            End If
            ' This attach also runs when the prop already existed, so a repeat call re-attaches
            ' the same prop 4 units above the ped instead of making another.
            If Exists(B7AAA) Then B7AAA.AttachTo(hulk, 0, GTA.Math.Vector3.WorldUp * 4.0F, GTA.Math.Vector3.Zero)
        End Sub

        ''' <summary>
        ''' Detaches the prop, freezes the ped and turns off its collision, makes the prop 10000
        ''' heavy and sends it along pDir. With a unit pDir the speed is 100, which equals the
        ''' max-speed cap. The freeze and collision change stay until releaseAnchorProp undoes them.
        ''' </summary>
        Private Sub launchAnchorProp(pDir As GTA.Math.Vector3)
            If Exists(B7AAA) Then
                B7AAA.Detach()
                B7AAA.IsVisible = False
                hulk.FreezePosition = True
                setCollision(hulk, False, True)
                setEntityMass(B7AAA, 10000.0#)
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, B7AAA, 100.0#)
                B7AAA.Velocity = pDir * 100.0F
            End If
        End Sub

        ''' <summary>
        ''' Restores collision and movement even when the prop is already gone, and clears B7AAA so
        ''' the next createAnchorProp makes a new prop.
        ''' </summary>
        Private Sub releaseAnchorProp()
            setCollision(hulk, True, True)
            hulk.FreezePosition = False
            If Exists(B7AAA) Then B7AAA.Delete()
            B7AAA = Nothing
        End Sub

        ''' <summary>
        ''' The ped's speed is capped at kh on every call. B20AA is cleared at the end, so only an
        ''' increaseJump made since the previous call counts here.
        ''' </summary>
        Private Sub jumpTick()
            Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, hulk, kh)
            ' kf is true only while canAct() holds, the leap began under 1000 ms ago, kj was refreshed
            ' in the last 100 ms and the ped is not falling faster than 1 m/s.
            kf = canAct() AndAlso Now.Subtract(ki).TotalMilliseconds < 1000 AndAlso
                Now.Subtract(kj).TotalMilliseconds < 100 AndAlso hulk.Velocity.Z > -1.0F
            ' The vertical part of kg decays by 25% per call, or by only 10% while B20AA is set.
            ' From kg.Z = 5, three plain calls leave about 2.11, three boosted calls about 3.65.
            If kg.Length > 0.01 Then
                If Not B20AA Then
                    kg.Z *= 0.75
                Else
                    kg.Z *= 0.9
                End If
            End If
            Dim horizForce As GTA.Math.Vector3 = kg
            horizForce.Z = 0.0F
            ' The horizontal part loses 3% per call only while its length is above 0.8, then stays
            ' constant. A level kg of 5 from jump takes 61 calls to drop to 0.8.
            If horizForce.Length > 0.8 Then
                kg.X *= 0.97
                kg.Y *= 0.97
            End If
            ' After 250 ms since ke the sound kd is stopped once. kc latches so the stop is not
            ' repeated.
            If Not kc AndAlso Now.Subtract(ke).TotalMilliseconds > 250 Then
                kc = True
                stopSound(kd)
            End If
            ' With a target entity kg is zeroed, and the ped is moved by fixed forces toward the
            ' waypoints set in jump instead.
            If Exists(gs) Then
                kg = GTA.Math.Vector3.Zero
                ' Phase 0 pushes toward the peak BCAAA. It moves on to phase 1 once the ped is
                ' within 3 m of the peak and more than 200 ms have passed since ki, or as soon as
                ' the ped falls faster than 0.1 m/s.
                If jy = 0 Then
                    B20AA = True
                    Dim dirToPeak As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(BCAAA - hulk.Position)
                    hulk.ApplyForce(dirToPeak * 2.0F)
                    Dim distPeak As Double = hulk.Position.DistanceTo(BCAAA)
                    Dim distPeakNext As Double = hulk.Position.DistanceTo(BCAAA + dirToPeak * 0.25F)
                    If ((distPeak < 3 OrElse distPeakNext < distPeak) AndAlso Now.Subtract(ki).TotalMilliseconds > 200) OrElse
                        hulk.Velocity.Z < -0.1 Then
                        jy = 1
                    End If
                    ' A helicopter target loses 10% of its velocity on every steering call.
                    If gs.Model.IsHelicopter Then
                        gs.Velocity *= 0.9F
                    End If
                ElseIf jy = 1 Then
                    B20AA = True
                    Dim dirToTarget As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(CCAA1 - hulk.Position)
                    hulk.ApplyForce(dirToTarget * 2.1F)
                    Dim distTarget As Double = hulk.Position.DistanceTo(CCAA1)
                    Dim distTargetNext As Double = hulk.Position.DistanceTo(CCAA1 + dirToTarget * 0.25F)
                    If gs.Model.IsHelicopter Then
                        gs.Velocity *= 0.9F
                    End If
                    If distTarget < 3 OrElse distTargetNext < distTarget Then
                        If gs.Model.IsHelicopter Then
                            Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, gs, True, True)
                        End If
                        gs = Nothing
                        jy = 3
                    End If
                End If
            Else
                ' Without a target, kg is applied only while the ped is airborne or inside the kf
                ' window, B00AA was stamped in the last 50 ms, and it is not ragdolled. A pending
                ' increaseJump adds an extra upward push of 0.75.
                If (inAir OrElse inAirAux OrElse kf) AndAlso
                    Now.Subtract(B00AA).TotalMilliseconds < 50 AndAlso Not isRagdoll Then
                    hulk.ApplyForce(kg)
                    If B20AA Then hulk.ApplyForce(GTA.Math.Vector3.WorldUp * 0.75F)
                End If
            End If
            ' kf needs kj to be under 100 ms old, so calling increaseJump before every call keeps
            ' renewing kj here. That extends the leap up to the 1000 ms limit counted from ki.
            If (inAir OrElse inAirAux) AndAlso kf Then
                If B20AA Then kj = Now
            End If
            B20AA = False
        End Sub

        ''' <summary>
        ''' Stamps C20A1 and sets B20AA, which the next jumpTick call uses and then clears.
        ''' </summary>
        Public Sub increaseJump()
            C20A1 = Now
            B20AA = True
        End Sub

        ''' <summary>
        ''' Nothing happens while in a vehicle. Unless kk is set, the ped must pass canAct(), and an
        ''' airborne call inside the kf window only extends the current leap.
        ''' </summary>
        Public Sub jump(pTargetPos As GTA.Math.Vector3, pTargetEnt As GTA.Entity, bForwardJump As Boolean)
            If Not Exists(currentVeh) Then
                If Not kk Then
                    If Not canAct() Then
                        Return
                    End If
                    If inAir OrElse inAirAux Then
                        If Not kf Then
                            Return
                        End If
                    End If
                    If kf Then
                        increaseJump()
                        Return
                    End If
                    ' The player's target entity is dropped unless HULKv.bAimPressed is set.
                    If bPlayer AndAlso Not HULKv.bAimPressed Then pTargetEnt = Nothing
                End If
                ' A lifted entity is dropped first. If hm is set or ij is not -1, the jump then
                ' stops without launching.
                If isLifting() Then leaveLiftedEntity()
                If hm OrElse ij <> -1 Then
                    Return
                End If
                anim_stopPedAnim(hulk, HULKv.dn.dict, "ground_attack_on_spot", 1000.0#)
                ' Setting gs and resetting jy to 0 makes jumpTick start the peak phase whenever gs
                ' exists.
                gs = pTargetEnt
                jy = 0
                jj = 0.0#
                Dim jumpDir As GTA.Math.Vector3 = directionToTarget(Nothing)
                If bPlayer AndAlso Not HULKv.isLookingBehind() Then jumpDir = GTA.GameplayCamera.Direction
                Dim curVel As GTA.Math.Vector3 = velocity
                ' Speeds above 80 are clamped to 80. curVel is used only for the untargeted jump
                ' strength.
                If curVel.Length > 80.0F Then curVel = GTA.Math.Vector3.Normalize(curVel) * 80.0F
                If Exists(gs) Then
                    ' The aim point leads the target by 0.7 s of its velocity, e.g. 14 m ahead of
                    ' a car moving at 20 m/s.
                    Dim targetPos As GTA.Math.Vector3 = gs.Position + gs.Velocity * 0.7F
                    If isVehicle(gs) Then
                        Dim toTarget As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(targetPos - hulk.Position)
                        ' For vehicles the aim point is pulled back toward the ped by half the
                        ' model's Y dimension, e.g. 2.3 m for a model 4.6 m along Y.
                        targetPos = targetPos - toTarget * gs.Model.GetDimensions().Y * 0.5F
                    End If
                    Dim dist As Double = targetPos.DistanceTo(hulk.Position)
                    Dim heightDif As Double = System.Math.Max(0.0F, targetPos.Z - hulk.Position.Z) * 4.0F
                    ' When the target is ir, the peak lies 15% of the distance (at least 7 m
                    ' counted) along the line and the same amount higher. At 20 m that is 3 m
                    ' along and 3 m up; at 4 m it is 1.05 m along and 1.05 m up.
                    If gs = ir Then
                        dist = System.Math.Max(7.0#, dist) * 0.15
                        BCAAA = hulk.Position + GTA.Math.Vector3.Normalize(targetPos - hulk.Position) * CSng(dist)
                        BCAAA.Z += (GTA.Math.Vector3.WorldUp * CSng(dist)).Z
                    Else
                        ' Any other target gets a peak 45% along the line, raised by at least 7 m
                        ' or 80% of the distance. At 20 m that is 9 m along and 16 m up; at 5 m it
                        ' is 2.25 m along and 7 m up.
                        BCAAA = hulk.Position + GTA.Math.Vector3.Normalize(targetPos - hulk.Position) * CSng(dist) * 0.45F
                        BCAAA.Z += (GTA.Math.Vector3.WorldUp * CSng(System.Math.Max(7.0#, dist * 0.8))).Z
                    End If
                    CCAA1 = targetPos
                End If
                ' An explicit position replaces the waypoints with the same 45% rule and aims the
                ' launch at the peak. If gs is also set, jumpTick steers through these waypoints.
                If pTargetPos <> GTA.Math.Vector3.Zero Then
                    Dim destPos As GTA.Math.Vector3 = pTargetPos
                    Dim destDist As Double = destPos.DistanceTo(hulk.Position)
                    Dim destHeightDif As Double = System.Math.Max(0.0F, destPos.Z - hulk.Position.Z) * 4.0F
                    BCAAA = hulk.Position + GTA.Math.Vector3.Normalize(destPos - hulk.Position) * CSng(destDist) * 0.45F
                    BCAAA.Z += (GTA.Math.Vector3.WorldUp * CSng(System.Math.Max(7.0#, destDist * 0.8))).Z
                    CCAA1 = destPos
                    jumpDir = GTA.Math.Vector3.Normalize(BCAAA - hulk.Position)
                    CCAA1 = destPos
                Else
                    If Exists(gs) Then
                        jumpDir = GTA.Math.Vector3.Normalize(BCAAA - hulk.Position)
                    Else
                        ' The strength is the clamped speed with a floor of 0.1, and values under
                        ' 5 become 0.15.
                        Dim jumpStrength As Double = System.Math.Max(0.1, CDbl(curVel.Length))
                        If jumpStrength < 5 Then jumpStrength = 0.15
                        If bForwardJump Then
                            ' The up offset is always twice the front offset, so the normalized
                            ' direction is the same for every strength. At strength 10 the local
                            ' offset is 10 forward and 20 up, which gives 0.447 forward and 0.894
                            ' up, about 63 degrees above horizontal.
                            jumpDir = GTA.Math.Vector3.Normalize(hulk.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeTop * CSng(jumpStrength) * 2.0F +
                                                                                              GTA.Math.Vector3.RelativeFront * CSng(jumpStrength)) - hulk.Position)
                        Else
                            jumpDir = GTA.Math.Vector3.Normalize(hulk.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeTop) - hulk.Position)
                        End If
                    End If
                End If
                ' Only below 8 m/s is the crouch played. The script is blocked in these wait loops
                ' until the animation starts (for at most 1 s) and then runs past 0.3.
                If velocity.Length < 8.0F Then
                    hulk.Task.ClearAllImmediately()
                    customModelPropTick(True)
                    anim_playPedAnim(hulk, HULKv.df.dict, "pickup", 8.0#, animFlags.normal, False)
                    Dim t As Integer = GTA.Game.GameTime
                    Do While Not anim_isPlayingPedAnim(hulk, HULKv.df.dict, "pickup", 1.0#) AndAlso GTA.Game.GameTime - t < 1000
                        GTA.Script.Wait(10)
                    Loop
                    ' A free jump with no position and no ir or gs faces the camera or
                    ' directionToTarget. Every other jump faces the launch direction.
                    If pTargetPos = GTA.Math.Vector3.Zero AndAlso Not Exists(ir) AndAlso Not Exists(gs) Then
                        If bPlayer AndAlso Not HULKv.isLookingBehind() Then
                            hulk.Heading = CSng(directionToHeading(GTA.GameplayCamera.Direction))
                        Else
                            hulk.Heading = CSng(directionToHeading(directionToTarget(Nothing)))
                        End If
                    Else
                        hulk.Heading = CSng(directionToHeading(jumpDir))
                    End If
                    ' Playback jumps to 0.17 and runs at double speed, which shortens the crouch
                    ' before the loop below waits for it to pass 0.3.
                    anim_setAnimTime(hulk, HULKv.df.dict, "pickup", 0.17)
                    anim_setAnimSpeed(hulk, HULKv.df.dict, "pickup", 2.0#)
                    Do While anim_isPlayingPedAnim(hulk, HULKv.df.dict, "pickup", 0.3)
                        GTA.Script.Wait(10)
                    Loop
                    anim_stopPedAnim(hulk, HULKv.df.dict, "pickup", 2.0#)
                End If
                ' kg is the force jumpTick applies and decays after launch, five times the unit
                ' launch direction.
                kg = jumpDir * 5.0F
                playSoundFromCoord(-1, "Explosion_04", hulk.Position + GTA.Math.Vector3.WorldDown * 75.0F, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                ptfx_triggerOnEntity(hulk, "scr_carsteal4_tyre_spiked", "scr_carsteal3", GTA.Math.Vector3.WorldDown, GTA.Math.Vector3.Zero, 1.0#)
                ' A targeted launch adds half the distance to the peak as speed, at least 15. A
                ' peak 40 m away gives 20 m/s.
                If Exists(gs) Then
                    hulk.Velocity += jumpDir * CSng(System.Math.Max(15.0#, BCAAA.DistanceTo(hulk.Position) * 0.5))
                Else
                    hulk.Velocity += jumpDir * 15.0F
                End If
                ' ki starts the 1000 ms leap window and kj the 100 ms refresh window. kf is set so
                ' airborne jump calls right after launch extend this leap.
                ki = Now
                kj = Now
                kf = True
            End If
        End Sub

        ''' <summary>
        ''' For the player, this switches back to originalPlayerModel and waits 500 ms before
        ''' restoring clothes and weapons. hulk is then re-read, because changing the player model
        ''' gives the player a new ped. All proofs, ragdoll, movement clipset and a max health of
        ''' 200 are reset after that.
        ''' </summary>
        Public Sub disablePowers()
            bPowersOn = False
            ha = 0
            clearHeavyEnemy(hulk)
            If bPlayer Then
                removeProps()
                Native.Function.Call(Hash.SET_PLAYER_MODEL, GTA.Game.Player, HULKv.originalPlayerModel.Hash)
                GTA.Script.Wait(500)
                restoreUserClothes(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
                restorePedWeapons(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
                hulk = GTA.Game.Player.Character
            End If
            setEntityProofs(hulk, False, False, False, False, False, False, False, False)
            enablePedAmbAnims(hulk)
            Native.Function.Call(Hash.SET_PED_MAX_HEALTH, hulk, 200)
            allowRagdoll(hulk)
            ' Health is refilled only for a living ped, so a dead one is not revived.
            If hulk.IsAlive Then hulk.Health = 200
            Native.Function.Call(Hash.RESET_PED_MOVEMENT_CLIPSET, hulk)
            hulk.IsVisible = True
            If fe Then fe = False
        End Sub

        ''' <summary>
        ''' Declaration order gives these the values 0 to 3 shown beside them.
        ''' </summary>
        Private Enum THitTargetType As Integer
            lampPole            '0
            ped                 '1
            veh                 '2
            prop                '3
        End Enum


        ''' <summary>
        ''' Pairs an entity handle with its creation time. The constructor registers the instance
        ''' itself, so callers only need to construct it.
        ''' </summary>
        Private Class TIgnoredEntity

            Public iHandle As Integer
            Public timerIgnore As DateTime

            Public Sub New(pHandle As Integer)
                iHandle = pHandle
                timerIgnore = Now
                ' The instance is added to listDeferredHandlesIgnore only when isHandleDeferredIgnored returns False for the handle.
                If Not isHandleDeferredIgnored(pHandle) Then
                    listDeferredHandlesIgnore.Add(Me)
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Holds a prop together with the bone, offset and rotation used to attach it to a ped.
        ''' fallOffset and fallRotOffset are alternate placements.
        ''' </summary>
        Public Class TCustomHulkPropModel

            Public obj As GTA.Prop = Nothing

            Private vOffset As GTA.Math.Vector3
            Private vRot As GTA.Math.Vector3
            Private iBone As Integer

            Public hideInFPS As Boolean = False

            Public fallOffset As GTA.Math.Vector3 = GTA.Math.Vector3.Zero
            Public fallRotOffset As GTA.Math.Vector3 = GTA.Math.Vector3.Zero

            ''' <summary>
            ''' The bone, offset and rotation are stored only when the prop exists.
            ''' </summary>
            Public Sub New(o As GTA.Prop, pbone As Integer, poffset As GTA.Math.Vector3, prot As GTA.Math.Vector3)
                If Exists(o) Then
                    obj = o
                    vOffset = poffset
                    vRot = prot
                    iBone = pbone
                End If
            End Sub

            ''' <summary>
            ''' When fh is set, the fall offset and fall rotation are used, and each one falls back
            ''' to its normal value when it is zero. When fh is not set, the normal values are
            ''' always used.
            ''' </summary>
            Public Sub attach(p As GTA.Ped)
                If Exists(p) Then
                    Dim _vOff As GTA.Math.Vector3 = fallOffset
                    Dim _vRot As GTA.Math.Vector3 = fallRotOffset
                    If _vOff = GTA.Math.Vector3.Zero Then _vOff = vOffset
                    If _vRot = GTA.Math.Vector3.Zero Then _vRot = vRot
                    If fh Then
                        obj.AttachTo(p, getPedBoneIndex(p, iBone), _vOff, _vRot)
                    Else
                        obj.AttachTo(p, getPedBoneIndex(p, iBone), vOffset, vRot)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Errors are swallowed, so a missing or already deleted prop is ignored. If Detach
            ''' throws, Delete is skipped.
            ''' </summary>
            Public Sub delete()
                Try
                    obj.Detach()
                    obj.Delete()
                Catch
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Sums hit amounts for a vehicle and puts it out of control 350 ms after the first hit
        ''' once the sum reaches 1. ii records every handle that has been seen.
        ''' </summary>
        Private Class TVehicleImpact

            Private target As GTA.Vehicle
            Private timerCollisionBugFix As Date
            Private damageSum As Double = 0

            Public Sub New(veh As GTA.Vehicle, pHitAmount As Double)
                target = veh
                ' A handle already in ii is skipped entirely. Otherwise a hit on a vehicle already
                ' in vehicleImpactList adds to that instance, and only the first instance is kept.
                If Exists(target) AndAlso Not ii.Contains(target.Handle) Then
                    ii.Add(target.Handle)
                    Dim isNewVeh As Boolean = True
                    'check if it has existing collision instance on list
                    For Each _inst In vehicleImpactList
                        If Exists(_inst.target) AndAlso _inst.target.Handle = target.Handle Then
                            _inst.damageSum += pHitAmount
                            isNewVeh = False
                            Exit For
                        End If
                    Next
                    If isNewVeh Then
                        damageSum = pHitAmount
                        timerCollisionBugFix = Now
                        vehicleImpactList.Add(Me)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' The thrown exception is only a way to leave. Reaching the limit, or any error such
            ''' as a deleted target, removes the instance from vehicleImpactList. A single hit of
            ''' 0.6 never triggers on its own.
            ''' </summary>
            Public Sub tick()
                Try
                    If damageSum >= 1.0# AndAlso
                        Now.Subtract(timerCollisionBugFix).TotalMilliseconds > 350 Then
                        Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, target, True, True)
                        Throw New Exception("done")
                    End If
                Catch e As Exception
                    vehicleImpactList.Remove(Me)
                End Try
            End Sub
        End Class


        ''' <summary>
        ''' Keeps a thrown train moving toward 1.25 times the velocity it had when wrapped. After 30
        ''' s it is deleted if it is more than 75 m from the camera, and otherwise released.
        ''' </summary>
        Friend Class TThrownTrain

            Public train As GTA.Vehicle = Nothing
            Public vel As GTA.Math.Vector3
            Private timer As Date

            Public Sub New(v As GTA.Vehicle)
                train = v
                If Exists(train) Then
                    vel = train.Velocity * 1.25
                    timer = Now
                    thrownTrainList.Add(Me)
                End If
            End Sub

            Public Sub tick()
                Try
                    Dim _dif As TimeSpan = Now.Subtract(timer)
                    If _dif.TotalSeconds > 30 Then
                        If Not Exists(train) Then Throw New Exception("gone")
                        Dim tpos As GTA.Math.Vector3 = train.Position
                        If tpos.DistanceTo(GTA.GameplayCamera.Position) > 75.0F Then
                            train.Delete()
                        Else
                            train.MarkAsNoLongerNeeded()
                        End If
                    End If
                    ' Below the target speed the train is pushed along vel with a force of at most
                    ' 1, plus a downward 0.5; at or above it, its speed drops 1% per call. After 3
                    ' s vel itself decays 1% per call, so 30 m/s falls to the 0.2 cut-off after
                    ' about 499 calls.
                    If vel.Length > 0.2 Then
                        If train.Velocity.Length < vel.Length Then
                            train.ApplyForce(GTA.Math.Vector3.Normalize(vel) * System.Math.Min(1.0F, vel.Length) +
                                             GTA.Math.Vector3.WorldDown * 0.5)
                        Else
                            train.Speed *= 0.99
                        End If
                        _dif = Now.Subtract(timer)
                        If _dif.TotalMilliseconds > 3000 Then
                            vel *= 0.99
                        End If
                    End If
                Catch
                    ' Any error, including the "gone" exception, removes the train from
                    ' thrownTrainList.
                    thrownTrainList.Remove(Me)
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Holds pending kills. Each TDelayedPedKill adds itself here and is removed by its own
        ''' tick.
        ''' </summary>
        Private Shared iu As New List(Of TDelayedPedKill)

        Friend Class TDelayedPedKill

            Public p As GTA.Ped
            Public timerDie As DateTime

            Public Sub New(pPed As GTA.Ped)
                p = pPed
                timerDie = Now
                iu.Add(Me)
            End Sub

            ''' <summary>
            ''' The record is removed before Kill is tried, so a kill that fails is never retried.
            ''' </summary>
            Public Sub tick()
                If Now.Subtract(timerDie).TotalMilliseconds > 200 Then
                    iu.Remove(Me)
                    Try
                        p.Kill()
                    Catch
                    End Try
                End If
            End Sub
        End Class

        Friend Class TTimedEntity

            Public ent As GTA.Entity = Nothing
            Private timer As DateTime
            Private timeOfLife As Integer

            ''' <summary>
            ''' Is compares references, so only the same entity object already in ix is rejected as
            ''' a duplicate. The default lifetime is 1000 ms.
            ''' </summary>
            Public Sub New(pEnt As GTA.Entity, Optional pTimeOfLife As Integer = 1000)
                For Each _e In ix
                    If _e.ent Is pEnt Then Exit Sub
                Next
                ent = pEnt
                timer = Now
                timeOfLife = pTimeOfLife
                ix.Add(Me)
            End Sub

            ''' <summary>
            ''' After timeOfLife milliseconds the record removes itself from ix.
            ''' </summary>
            Public Sub tick()
                If Now.Subtract(timer).TotalMilliseconds > timeOfLife Then
                    ix.Remove(Me)
                End If
            End Sub
        End Class


        ''' <summary>
        ''' Pushes an entity for at most 200 ms, or until its speed reaches the length of the target
        ''' force.
        ''' </summary>
        Friend Class TObjectPush

            Public obj As GTA.Entity = Nothing
            Private v0 As GTA.Math.Vector3
            Private timer As DateTime
            Private vTargetForce As GTA.Math.Vector3
            Private vTargetForceRot As GTA.Math.Vector3
            Private canDetach As Boolean = True

            Public Sub New(pObj As GTA.Entity, pForceDir As GTA.Math.Vector3, pForceRotation As GTA.Math.Vector3)
                obj = pObj
                timer = Now
                If Exists(obj) Then
                    ji.Add(Me)
                    v0 = obj.Position
                    vTargetForce = pForceDir
                    vTargetForceRot = pForceRotation
                End If
            End Sub

            ''' <summary>
            ''' The timeout, reaching the target speed and any error all go through the Catch, which
            ''' removes the instance from ji.
            ''' </summary>
            Public Sub tick()
                Try

                    Dim _dif As TimeSpan = Now.Subtract(timer)
                    If _dif.TotalMilliseconds > 200 Then
                        Throw New Exception("timeout")
                    End If
                    If obj.Velocity.Length < vTargetForce.Length Then
                        ' Objects are detached with a small explosion once, gy is stamped, and their
                        ' velocity is set directly before the force is applied.
                        If isObject(obj) Then
                            If canDetach Then
                                obj.Detach()
                                addExplosion(obj.Position, TExplosionType.Car, 0.1, 0, False, False, Nothing)
                                gy = Now
                                canDetach = False
                            End If
                            obj.Velocity = vTargetForce
                        End If
                        ' The force is applied on every call below the target speed, together with
                        ' the rotation offset passed in.
                        obj.ApplyForce(vTargetForce, vTargetForceRot)
                    Else
                        Throw New Exception("done")
                    End If
                Catch
                    ji.Remove(Me)
                End Try
            End Sub

        End Class



    End Class

    Partial Public Class TMeleeAttack

        ''' <summary>
        ''' The timing fields are in ascending order: charge 0.15, hit 0.25, hold 0.255, end of
        ''' attack 0.45, end of finish 0.6.
        ''' </summary>
        Public bPerformingMeleeAttack As Boolean = False
        Public user As GTA.Ped
        Public anim As String
        Private attackAnimDict As THelper.TAnimDict
        Public startTime As Double = 0.0#
        Public chargeTime As Double = 0.15
        Public hitTime As Double = 0.25
        Public holdTime As Double = 0.255
        Public endAttackTime As Double = 0.45
        Public endFinishTime As Double = 0.6
        Public target As GTA.Entity = Nothing
        Private targetOrigPos As GTA.Math.Vector3
        Public startSpeed As Double = 8.0#
        Public playSpeed As Double = 1.1
        Public flags As Integer = 0
        Private bMeleeHitScheduled As Boolean = False
        Private Shared MELEE_SPEED_COEF As Double = 1.0
        Private meleeSpeedBuffer As Double = 1.0
        Private timerHitCombo As DateTime = Now
        Public hitDir As GTA.Math.Vector3
        Private targetsHit As List(Of Integer) = New List(Of Integer)

        Public stunTime As Integer = 1000
        Public damage As Integer = 150
        Private Shared vOffset As GTA.Math.Vector3
        Public extraAttackerPush As Double = 0.0#
        Public fxBone As GTA.Bone = GTA.Bone.SKEL_R_Hand
        Public speedCoef As Double = 1.0

        Public bHighPointAttack As Boolean = True
        Public bGroundSpotAttack As Boolean = False
        Private bRegisteredHit As Boolean = False
        Private groundSpotSchedule As Double = 0.0#
        Private groundSpotTarget As GTA.Math.Vector3

        ''' <summary>
        ''' Only the user is stored. The early exit for a missing ped leaves every other field at
        ''' its default.
        ''' </summary>
        Public Sub New(pUser As GTA.Ped)
            user = pUser
            If Not Exists(user) Then
                Exit Sub
            End If
        End Sub


        ''' <summary>
        ''' Builds the attack animation dictionary from sDict and requests it straight away.
        ''' </summary>
        Public Sub setAnimSet(sDict As String)
            attackAnimDict = New THelper.TAnimDict(sDict)
            attackAnimDict.request()
        End Sub

    End Class

End Class
