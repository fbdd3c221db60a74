' Runs every tick to handle a ped's fall and landing. While the ped is airborne it pulls it
' downward, plays and steers a falling or held-attack animation, and records the peak downward
' speed in B10AA. On the first grounded tick after such a fall it resolves the landing once: it
' may do a smash hit or a landing animation, set off explosions, and damage and throw nearby
' vehicles, peds and props, with force scaled by that peak speed. Touching a vehicle or ped for
' over 50 ms counts as grounded. The jo block at the end then plays the chosen landing animation
' across later ticks.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        ''' <summary>
        ''' Shared, so one flag serves every THulk instance. It is set on the first airborne tick
        ''' and cleared on the first grounded one, so customModelPropTick(True) runs once per
        ''' transition instead of every tick.
        ''' </summary>
        Shared fh As Boolean

        Private Sub fallAndLandingTick()

            ' Contact probe: base becomes true if the ped touches any nearby vehicle or other ped;
            ' veh keeps the touched vehicle so the landing can hit it harder.
            Dim base As Boolean = False
            Dim veh As Vehicle = Nothing
            Dim touchedPed As Ped = Nothing

            ' Only the first touching vehicle within 15 units is kept; an entity that throws
            ' during the check is skipped rather than ending the tick.
            For Each c As Vehicle In World.GetNearbyVehicles(hulk, 15)

                Try
                    If Exists(c) AndAlso (c.IsTouching(hulk) OrElse hulk.IsTouching(c)) Then
                        base = True
                        veh = c
                        Exit For
                    End If
                Catch
                    Continue For
                End Try
            Next
            For Each c As Ped In World.GetNearbyPeds(hulk, 5)

                Try
                    ' The handle comparison stops the ped from counting itself as a contact.
                    If Exists(c) AndAlso (c.IsTouching(hulk) OrElse hulk.IsTouching(c)) AndAlso c.Handle <> hulk.Handle Then
                        base = True
                        touchedPed = c
                        Exit For
                    End If
                Catch
                    Continue For
                End Try
            Next

            ' B00AA is restamped on each tick without contact, so it freezes once contact starts
            ' and the 50 ms test below measures how long contact has lasted.
            If Not base Then
                B00AA = Now
            End If

            ' Example: contact begins at t = 0 and B00AA stops updating; at t = 60 ms the
            ' difference exceeds 50, so the grounded branch runs even if inAir is still set.
            If (inAir OrElse kf OrElse inAirAux) AndAlso canAct() AndAlso Now.Subtract(B00AA).TotalMilliseconds < 50 AndAlso Not inWater Then

                ' Airborne work goes ahead if ki is under 1 s old or more than 300 ms have passed
                ' since jm, which the grounded branch stamps every tick; a brief lift-off soon
                ' after touching ground is otherwise ignored.
                If Now.Subtract(ki).TotalMilliseconds < 1000 OrElse Now.Subtract(jm).TotalMilliseconds > 300 Then
                    jn = Now

                    If Not fh Then
                        fh = True
                        customModelPropTick(True)
                    End If

                    ' The wind sound starts once per fall. If kb is still -1, an ID is requested
                    ' and playback waits for a later tick. Clearing ka stops replays, and the
                    ' grounded branch sets ka back and stops kb.
                    If ka Then
                        If kb = -1 Then
                            getSoundID(kb)
                        Else
                            ka = False
                            playSoundFromEntity(kb, "Helicopter_Wind_Idle", hulk, "BASEJUMPS_SOUNDS")
                        End If
                    End If

                    ' The downward pull grows by 0.025 per tick while jj is below 1. Example: from
                    ' 0.9 it takes four ticks to reach 1.0, after which it stops growing.
                    If B20AA OrElse hulk.Velocity.Z < -0.1 Then
                        hulk.ApplyForce(Vector3.WorldDown * jj)
                        If jj < 1 Then jj += 0.025
                        C00A1 = hulk.Velocity.Z
                    End If

                    Dim baseball As Boolean = False

                    ' The local baseball hides the field, hence Me.baseball. An AI ped (not
                    ' bPlayer) gets gt when its target is within 15 units on the ground plane and
                    ' the baseball entity exists.
                    If Not bPlayer AndAlso Exists(ai_targetEntity) AndAlso getDistance2D(hulk.Position, ai_targetEntity.Position) < 15 AndAlso Exists(Me.baseball) Then
                        gt = True
                    End If

                    If gt Then
                        hulk.ApplyForce(Vector3.WorldDown * 2)
                        baseball = Exists(Me.baseball)
                    End If

                    ' Peak downward speed of this fall: falling at Z velocity -20 stores 20. It is
                    ' reset to 0 on every grounded tick, so it covers only the current fall.
                    B10AA = System.Math.Max(B10AA, hulk.Velocity.Z * -1)

                    ' A fall animation starts only when the ped is more than 5 units above
                    ' groundPos or ki is under 1 s old; jz spaces restart attempts at least 500 ms
                    ' apart.
                    If hulk.Position.Z - groundPos.Z > 5 OrElse Now.Subtract(ki).TotalMilliseconds < 1000 Then
                        If baseball Then
                            If Not anim_isPlayingPedAnim(hulk, dn.dict, "ground_attack_on_spot", 1) Then
                                If Now.Subtract(jz).TotalMilliseconds > 500 Then
                                    jz = Now
                                    ' While inAir the secure play call is used; otherwise the
                                    ' plain one.
                                    If inAir Then
                                        anim_playPedAnimSecure(hulk, dn.dict, "ground_attack_on_spot", 8, animFlags.unk2_air, False)
                                    Else
                                        anim_playPedAnim(hulk, dn.dict, "ground_attack_on_spot", 8, animFlags.unk2_air, False)
                                    End If
                                    anim_setAnimSpeed(hulk, dn.dict, "ground_attack_on_spot", 1.5)
                                    customModelPropTick(True)
                                End If
                            End If
                        Else
                            If Not anim_isPlayingPedAnim(hulk, db.dict, "dead_fall_up", 1) Then
                                If Now.Subtract(jz).TotalMilliseconds > 500 Then
                                    jz = Now
                                    If inAir Then
                                        anim_playPedAnimSecure(hulk, db.dict, "dead_fall_up", 8, CType(9, animFlags), False)
                                    Else
                                        anim_playPedAnim(hulk, db.dict, "dead_fall_up", 8, CType(9, animFlags), False)
                                    End If
                                    customModelPropTick(True)
                                End If
                            End If
                        End If
                    End If

                    ' Steering runs while lifting or while either fall animation plays. Setting jl
                    ' here is what lets the landing block run later, and only once per fall.
                    If isLifting() OrElse anim_isPlayingPedAnim(hulk, db.dict, "dead_fall_up", 1) OrElse (baseball AndAlso anim_isPlayingPedAnim(hulk, dn.dict, "ground_attack_on_spot", 1)) Then

                        jl = True
                        C10A1 = forwardVel.Length()
                        If hulkList.Count < 4 Then
                            ' Pitch is the negated forward speed clamped to -25..-15. Speed 20
                            ' gives -20, speed 5 gives -15, and speed 40 gives -25. It is applied
                            ' only while hulkList has fewer than 4 entries.
                            hulk.Rotation = New Vector3(System.Math.Max(-25, System.Math.Min(-15, C10A1 * -1)), hulk.Rotation.Y, hulk.Rotation.Z)
                        End If
                        If Not baseball Then
                            If hulk.Velocity.Z < 0 Then
                                ' Playback speed is a tenth of the downward speed, clamped to
                                ' 0.5..2: falling at 12 gives 1.2, and at 3 gives 0.5.
                                anim_setAnimSpeed(hulk, db.dict, "dead_fall_up", System.Math.Min(2, System.Math.Max(0.5, hulk.Velocity.Z * -0.1)))
                            Else
                                anim_setAnimSpeed(hulk, db.dict, "dead_fall_up", 1)
                            End If
                        Else
                            ' Past 27% of the attack clip, the clip is slowed almost to a stop to
                            ' hold the pose until touchdown, where the landing jumps it to 0.31.
                            If anim_getAnimTime(hulk, dn.dict, "ground_attack_on_spot") > 0.27 Then anim_setAnimSpeed(hulk, dn.dict, "ground_attack_on_spot", 0.025)
                        End If
                        If bPlayer Then
                            Dim facing As Vector3, target As Vector3
                            facing = RotationToDirection(hulk.Rotation)
                            target = RotationToDirection(GameplayCamera.Rotation)
                            If isLookingBehind() Then target = RotationToDirection(hulk.Rotation)
                            ' Each tick turns the heading a quarter of the way toward the camera
                            ' direction. When isLookingBehind() is true the target is the ped's own
                            ' facing, so it does not turn.
                            facing += ((target - facing) * 0.25)
                            hulk.Rotation = New Vector3(hulk.Rotation.X, hulk.Rotation.Y, directionToRotation(facing, 0).Z)
                            ' Back input shrinks kg horizontally by 3% per tick, and forward input
                            ' grows it by 2%. A vector shrunk below length 0.1 is reset to the
                            ' facing direction, because scaling a near-zero vector would hardly
                            ' grow it.
                            If isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY) Then
                                kg.X *= 0.97
                                kg.Y *= 0.97
                            ElseIf isButtonPressed(controls.INPUT_MOVE_UP_ONLY) Then
                                kg.X *= 1.02
                                kg.Y *= 1.02
                                If kg.Length() < 0.1 Then kg = RotationToDirection(hulk.Rotation)
                            End If
                        End If
                        ' Any helicopter the falling ped touches within 10 units is set out of
                        ' control.
                        For Each c As Vehicle In World.GetNearbyVehicles(hulk, 10)
                            Try
                                If Exists(c) AndAlso c.Model.IsHelicopter AndAlso (c.IsTouching(hulk) OrElse hulk.IsTouching(c)) Then
                                    Native.Function.Call(Hash.SET_VEHICLE_OUT_OF_CONTROL, c, True, True)
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If

                gu = Now
            Else

                ' Stamped on every grounded tick and read by the 300 ms test in the airborne
                ' condition.
                jm = Now
                If fh Then
                    fh = False
                    customModelPropTick(True)
                End If

                gs = Nothing

                kk = False

                ' ka and kc act as "sound stopped" flags, so each looping sound is stopped once
                ' when the ped becomes grounded, not on every tick.
                If Not ka Then
                    ka = True
                    stopSound(kb)
                End If

                If Not kc Then
                    kc = True
                    stopSound(kd)
                End If

                ' jl is set only during a steered fall, so the landing below runs once per
                ' touchdown; collision is switched back on and any lifted entity is let go first.
                If jl Then
                    jl = False
                    setCollision(hulk, True, True)

                    If isLifting() Then
                        leaveLiftedEntity()
                    End If
                    hulk.Task.ClearAnimation(db.dict, "dead_fall_up")
                    Dim attackLanding As Boolean = False

                    ' A held ground attack lands as a smash: the clip jumps to 0.31 at speed 1.5
                    ' and performSmashHit runs with hj pointing down. attackLanding then keeps the
                    ' landing animation from replacing it.
                    If anim_isPlayingPedAnim(hulk, dn.dict, "ground_attack_on_spot", 1) Then

                        anim_setAnimTime(hulk, dn.dict, "ground_attack_on_spot", 0.31)
                        anim_setAnimSpeed(hulk, dn.dict, "ground_attack_on_spot", 1.5)

                        attackLanding = True
                        hj = Vector3.WorldDown
                        hk = 0
                        performSmashHit()

                        hn = True
                        CEAA1 = Now
                    End If
                    ' A landing is hard when the peak downward speed exceeded 15.
                    Dim hardLanding As Boolean = B10AA > 15, landedOnTarget As Boolean = False

                    If Exists(ir) Then
                        ' A capsule of radius 0.35 swept 2 units down from the ped, ignoring the
                        ' ped itself, tests whether ir is directly underneath.
                        Dim hit = World.RaycastCapsule(hulk.Position, hulk.Position + Vector3.WorldDown * 2, 0.35, IntersectOptions.Everything, hulk)
                        If hit.DitHitEntity AndAlso hit.HitEntity = ir Then
                            landedOnTarget = True
                            gt = True
                            hulk.Velocity = Vector3.WorldDown * 10
                            addExplosion(hulk.Position, TExplosionType.Bike, 1, 0.5, False, False, hulk)
                            gy = Now
                        End If
                    End If
                    ' These values drive the jo playback block below. jp is the clip name, jr the
                    ' time at which playback ends, js the start time, jt..ju a slowed window, jv
                    ' the speed inside it, jx the normal speed, and jw either 1 for speed-driven
                    ' playback or a manual time step.
                    If hardLanding OrElse landedOnTarget Then
                        jx = 1
                        js = 0
                        jt = 1
                        jq = da
                        jv = 0.1
                        jw = 1
                        ' With gt the clip is stepped by hand from 0.16. Example: from 0.167 a
                        ' step of 0.007 reaches 0.174, inside the window, where the step drops to
                        ' 0.00007, so passing 0.175 takes about 15 ticks.
                        If gt Then

                            jp = "getup_l_0"
                            jr = 0.439

                            js = 0.16
                            jt = 0.17
                            ju = 0.175

                            jq = dm

                            jx = 1

                            jv = 0.01
                            jw = 0.007
                        ElseIf forwardVel.Length() > 10 Then
                            jp = "land_roll"
                            jr = 0.3
                        Else
                            jp = "land_steps"
                            jr = 0.2
                        End If
                        If Not attackLanding Then
                            hulk.Task.ClearAnimation(jq.dict, jp)
                            anim_playPedAnimSecure(hulk, jq.dict, jp, 8, animFlags.unk2_air, False)
                        End If
                        customModelPropTick(True)
                        ' The particle is offset down by 35 minus the peak speed, floored at 1. A
                        ' peak of 20 puts it 15 below, and a peak of 40 puts it 1 below.
                        ptfx_triggerOnEntity(hulk, "scr_reconstruct_pipe_impact", "scr_reconstructionaccident", Vector3.WorldDown * System.Math.Max(1, 35 - B10AA), Vector3.Zero, 0.4)
                        ' impactScale is the peak speed over 35, floored at 0.5. A peak of 17.5
                        ' gives 0.5, and a peak of 70 gives 2.
                        Dim impactScale As Double = System.Math.Max(0.5, B10AA / 35)
                        If gt Then
                            ' With gt the explosion sits 65 minus the peak below the ped, so a
                            ' peak of 25 puts it 40 below, and the ped is the owner. Otherwise it
                            ' sits five times deeper (200 for the same peak) with no owner.
                            addExplosion(hulk.Position + Vector3.WorldDown * System.Math.Max(1, 65 - B10AA), TExplosionType.Tanker, 0.1, 1, False, True, hulk)
                            madAmount += 0.5 * mRandom.NextDouble()
                        Else
                            addExplosion(hulk.Position + Vector3.WorldDown * System.Math.Max(1, (65 - B10AA) * 5), TExplosionType.Tanker, 0.1, 1, False, True, Nothing)
                        End If
                        gy = Now
                        Dim vehForceCoef As Double = 0.3, pedForceCoef As Double = 0.1
                        ' The radius is at least 20, for example 30 when impactScale is 2. Without
                        ' gt it is halved and stored as an integer.
                        Dim radius As Int32 = System.Math.Max(20, 15 * impactScale)
                        If gt Then
                            vehForceCoef = 1
                            pedForceCoef = 1
                        Else
                            radius *= 0.5
                        End If
                        For Each C As Vehicle In World.GetNearbyVehicles(hulk, radius)
                            Try
                                If Exists(C) Then
                                    derailTrain(C)
                                    Dim dims As Vector3 = C.Model.GetDimensions()
                                    ' Vehicle force is 1.5 at distance 0 with coefficient 1,
                                    ' falling to the 0.5 floor at 15 units. With 0.3 the raw value
                                    ' is at most 0.45, so every vehicle gets 0.5 when gt is false.
                                    Dim force As Double = System.Math.Max(0.5, (1.5 - C.Position.DistanceTo(hulk.Position) / 15) * vehForceCoef)
                                    ' Five dents at heights -0.5 to 0.5 are placed 2 units in from
                                    ' the vehicle's centre toward the ped. Each point is converted
                                    ' to vehicle-local coordinates before SET_VEHICLE_DAMAGE.
                                    For zAdd As Double = -0.5 To 0.5 Step 0.25
                                        Dim offset As Vector3 = C.Position + Vector3.Normalize(hulk.Position - C.Position) * 2
                                        offset = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, New InputArgument() {C, offset.X, offset.Y, offset.Z + zAdd})

                                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, New InputArgument() {C, offset.X, offset.Y, offset.Z, 200 * force * 2, 200 * force * 2, 1})
                                    Next

                                    ptfx_triggerOnEntity(C, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, Vector3.Zero, 1)

                                    If C.Model.IsBike Then
                                        evadePassengers(C, Nothing, Nothing)
                                    End If

                                    ' Under gt, each of doors 0 to 7 of a vehicle within 10 units
                                    ' breaks with a 50% chance.
                                    If gt AndAlso (C.Position.DistanceTo(hulk.Position) < 10) Then
                                        Dim door As Int16 = 0

                                        Do
                                            If mRandom.NextDouble() < 0.5 Then
                                                C.BreakDoor(door)
                                            End If
                                            door += 1
                                        Loop While door <= 7
                                    End If

                                    ' The vehicle the ped stood on takes roof damage at its model
                                    ' height and is pushed down and outward. Other vehicles are
                                    ' pushed outward and up. The vertical part is scaled by
                                    ' getMassCoef.
                                    If Exists(veh) AndAlso C.Handle = veh.Handle Then

                                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, New InputArgument() {C, 0, 0, dims.Z, 200 * force * impactScale, 200 * force * impactScale, 1})

                                        C.ApplyForce(Vector3.Normalize(C.Position - hulk.Position) * force * 5 * impactScale + Vector3.WorldDown * force * 15 * impactScale * CSng(getMassCoef(C)), Vector3.WorldNorth + Vector3.WorldEast)
                                    Else
                                        C.ApplyForce(Vector3.Normalize(C.Position - hulk.Position) * force * 7 * impactScale + Vector3.WorldUp * force * 5 * impactScale * CSng(getMassCoef(C)), Vector3.WorldNorth + Vector3.WorldEast)
                                    End If
                                End If
                            Catch
                                Continue For
                            End Try
                        Next

                        For Each Ped2 As Ped In World.GetNearbyPeds(hulk, radius)
                            Try
                                If Exists(Ped2) AndAlso Not Exists(Ped2.CurrentVehicle) AndAlso Ped2.Handle <> hulk.Handle Then
                                    If Ped2.IsAttached Then
                                        Ped2.Detach()
                                    End If
                                    Ped2.CanRagdoll = True
                                    ' Ped force has no floor. With coefficient 1, a ped at 1.5
                                    ' units gets 1.4, above 1.35, and is driven down and out; at 3
                                    ' units it gets 1.3 and is thrown up. With 0.1 it peaks at
                                    ' 0.15.
                                    Dim force As Double = (1.5 - Ped2.Position.DistanceTo(hulk.Position) / 15) * pedForceCoef
                                    setPedToRagdoll(Ped2, 1000 * force * impactScale, 1000 * force * impactScale, 0, True, True, False)
                                    ptfx_triggerOnEntity(Ped2, "scr_finale2_blood_entry", "scr_finale2", Vector3.Zero, Vector3.Zero, 3)

                                    If force > 1.35 Then
                                        Ped2.ApplyForce(Vector3.Normalize(Ped2.Position - hulk.Position) * force * 25 * impactScale + Vector3.WorldDown * force * 12 * impactScale, Vector3.WorldEast + Vector3.WorldNorth)
                                    Else
                                        Ped2.ApplyForce(Vector3.Normalize(Ped2.Position - hulk.Position) * force * 15 * impactScale + Vector3.WorldUp * force * 12 * impactScale, Vector3.WorldEast + Vector3.WorldNorth)
                                    End If

                                    damagePed(Ped2, 50 * force * targetDamCoef(Ped2), 1)
                                    ' A ped holding a weapon object has its ammo zeroed and the
                                    ' current weapon removed.
                                    Dim weaponObj As Entity = Native.Function.Call(Of Entity)(Hash.GET_WEAPON_OBJECT_FROM_PED, Ped2, 1)

                                    If Exists(weaponObj) Then
                                        Ped2.Weapons.Current.Ammo = 0
                                        Ped2.Weapons.Remove(Ped2.Weapons.Current)
                                    End If

                                End If
                            Catch
                                Continue For
                            End Try
                        Next

                        If Not bImpactsLeavePropsAlone Then

                            ' Props within 10 × impactScale units, capped at 20, are detached and
                            ' shoved, except the ped's own entities and anything attached to a
                            ' ped.
                            For Each obj As Entity In World.GetNearbyProps(hulk.Position, System.Math.Min(20, 10 * impactScale))
                                Try
                                    If Exists(obj) AndAlso Not isOwnEntity(obj) Then
                                        Dim attachedTo As Entity = obj.GetEntityAttachedTo
                                        If Exists(attachedTo) AndAlso attachedTo.Model.IsPed Then
                                            Continue For
                                        End If
                                        obj.Detach()

                                        If obj.IsOnScreen Then
                                            ptfx_triggerOnEntity(obj, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, Vector3.Zero, 1)
                                        End If

                                        ' The push uses the unnormalised vector from the ped to a
                                        ' point 2 above the prop. Example: a prop 5 units away
                                        ' gets force (35 - 5) / 15 = 2, times 3.
                                        Dim force As Double = (35 - obj.Position.DistanceTo(hulk.Position)) / 15

                                        obj.ApplyForce((obj.Position + Vector3.WorldUp * 2 - hulk.Position) * force * 3, Vector3.WorldEast + Vector3.WorldNorth)
                                    End If
                                Catch

                                End Try
                            Next
                        End If
                    Else
                        ' A soft landing only sets off a small explosion far below. A peak of 10
                        ' puts it (40 - 10) × 10 = 300 units down.
                        addExplosion(hulk.Position + Vector3.WorldDown * CSng((40 - B10AA)) * 10, TExplosionType.Bike, 0.1, 1, False, True, Nothing)
                        gy = Now
                    End If

                    ptfx_triggerOnEntity(hulk, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.WorldDown, Vector3.Zero, 1)

                    ' With a pending ir, landing on it keeps the landing animation. Otherwise, if
                    ' ir is within 10 units, the animation is dropped, velocity is cut to a
                    ' quarter and a melee attack on ir starts. ir is cleared in both cases.
                    If Exists(ir) Then
                        If Not landedOnTarget Then
                            jo = ir.Position.DistanceTo(hulk.Position) > 10
                            If Not jo Then
                                hulk.Task.ClearAnimation(jq.dict, jp)
                                hulk.Velocity *= 0.25
                                meleeAttack(ir, 1, True)
                            End If
                        Else
                            jo = True
                        End If
                        ir = Nothing
                    Else
                        jo = (hardLanding OrElse gt)
                    End If
                    gu = Now
                ElseIf Now.Subtract(jn).TotalMilliseconds > 500 AndAlso anim_isPlayingPedAnim(hulk, db.dict, "dead_fall_up", 1) Then
                    anim_stopPedAnim(hulk, db.dict, "dead_fall_up", 2)
                End If
                B10AA = 0
                C10A1 = 0
            End If
            ' Landing playback advances at most once per 50 ms of animation activity. It ends once
            ' the clip passes jr or stops playing, and before js it jumps to js and halts the ped.
            If jo Then
                If timeSinceLastAnimPlay() > 50 Then
                    customModelPropTick(True)
                    Dim animTime As Double = anim_getAnimTime(hulk, jq.dict, jp)
                    If animTime > jr OrElse Not anim_isPlayingPedAnim(hulk, jq.dict, jp, 1) Then
                        jo = False
                        hulk.Task.ClearAnimation(jq.dict, jp)
                    End If
                    If animTime < js Then
                        anim_setAnimTime(hulk, jq.dict, jp, js)
                        animTime = js
                        hulk.Velocity = Vector3.Zero
                    End If
                    If jw = 1 Then
                        If animTime > jt AndAlso animTime < ju Then
                            anim_setAnimSpeed(hulk, jq.dict, jp, jv)
                        Else
                            anim_setAnimSpeed(hulk, jq.dict, jp, jx)
                        End If
                    Else
                        ' Manual stepping: the clip is nearly frozen at speed 0.001 and its time
                        ' is advanced by jw, or by a hundredth of jw inside the jt..ju window.
                        Dim stepSize As Double = jw
                        If animTime > jt AndAlso animTime < ju Then
                            stepSize *= 0.01
                        End If
                        anim_setAnimSpeed(hulk, jq.dict, jp, 0.001)
                        anim_setAnimTime(hulk, jq.dict, jp, animTime + stepSize)
                    End If
                End If
                gu = Now
            End If
        End Sub

    End Class

End Class
