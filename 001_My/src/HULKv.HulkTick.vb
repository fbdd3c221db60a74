' Runs the per-tick update of one Hulk character, which may belong to the player or be run by AI.
' htick first copies the ped's state into fields such as inAir, velocity and forwardVel, which the
' later tick methods read. Each time tickSinceLastJump passes 1000 it runs a slower block that
' heals, spawns or gathers attacking troops, or prunes them. While powers are on, it handles death
' and recovery and then calls the feature ticks in a fixed order. For the baseball attack,
' startBaseballAttack picks a clip and its timing marks, baseballAttackTick drives that clip, and
' endBaseballAttack or discardBaseball finish it.
Imports GTA.Native
Imports GTA.Math
Imports GTA

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        ''' <summary>
        ''' Shared by every THulk instance, so each instance's htick ticks the same impact entries
        ''' once per call.
        ''' </summary>
        Private Shared vehicleImpactList As New List(Of TVehicleImpact)
        ''' <summary>
        ''' Ticked only through thrownTrainsTick, which htick calls with powers on and only on ticks
        ''' where tickSinceLastJump is a multiple of 500.
        ''' </summary>
        Private Shared thrownTrainList As New List(Of TThrownTrain)
        ''' <summary>
        ''' Shared across instances and ticked from the end on every powered htick. An entry that
        ''' throws is skipped for that pass.
        ''' </summary>
        Private Shared ix As New List(Of TTimedEntity)

        ''' <summary>
        ''' Must run every script tick for this instance. The state fields it sets near the top are
        ''' read by the feature ticks it calls later in the same pass.
        ''' </summary>
        Public Sub htick()

            ' tickSinceLastJump accumulates mInterval and resets at 1000. The block below runs once per
            ' wrap.
            tickSinceLastJump += mInterval

            If tickSinceLastJump >= 1000 Then

                ' The counter restarts at 0 instead of keeping the overshoot, so later Mod checks
                ' in this pass see 0.
                tickSinceLastJump = 0

                If anim_isPlayingPedAnim(hulk, dj.dict, "balcony_fight_female", 1) Then

                    ' The balcony animation is cut unless lifting or meleeAttack_attackInProgress keeps it.
                    If Not isLifting() AndAlso Not meleeAttack_attackInProgress Then

                        anim_stopPedAnim(hulk, dj.dict, "balcony_fight_female", 2)
                        hulk.Task.ClearAnimation(dj.dict, "balcony_fight_female")

                    End If

                End If

                If bPowersOn Then

                    ' Called from the slow block only, so military dispatch is re-evaluated at
                    ' most once per wrap.
                    dispatchMilitary()

                    Dim bSuperHeavy As Boolean = False

                    ' bSuperHeavy is set only for a non-player whose ai_targetEntity is not the player's
                    ' character.
                    If bPlayer OrElse Exists(ai_targetEntity) AndAlso ai_targetEntity.Handle = Game.Player.Character.Handle Then
                    Else
                        bSuperHeavy = True
                    End If

                    ' AndAlso binds tighter than OrElse. With enemyHulkHealth = 1000, a non-player heals
                    ' below 500 health, or below 950 when bSuperHeavy. A player heals below half of
                    ' playerHulkHealth.
                    If Not bPlayer AndAlso (hulk.Health < enemyHulkHealth * 0.5 OrElse bSuperHeavy AndAlso hulk.Health < enemyHulkHealth * 0.95) _
                            OrElse bPlayer AndAlso hulk.Health < playerHulkHealth * 0.5 Then

                        ' Healing comes in steps per wrap. A player below 2500 health who has
                        ' heavy cars gets 10 + 100 = 110 in that step, and a bSuperHeavy enemy
                        ' also gets 110.
                        hulk.Health += 10

                        If bPlayer AndAlso hulk.Health < 2500 AndAlso getHeavyCarsList(hulk).Count > 0 Then
                            hulk.Health += 100
                        End If

                        If bSuperHeavy Then
                            hulk.Health += 100
                        End If

                    End If

                    If Not bPlayer Then
                        ' Reapplied on every wrap, so the ped goes back into relGroupHulks even if
                        ' something else changes its group.
                        Native.Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, hulk, relGroupHulks)
                    End If

                    If Not bPlayer Then

                        ' Troop spawning and gathering happen only while the enemy is within 100
                        ' units of the gameplay camera.
                        If hulk.Position.DistanceTo(GameplayCamera.Position) < 100 Then

                            ' New troops are created one per wrap, and spawning stops while gx
                            ' holds 3 or more entries.
                            If gx.Count < 3 Then

                                Dim eGPos As Vector3 = getCreationPos(15, 15)

                                ' When the enemy is over 100 units from the player, the troop
                                ' appears within 35 units of the enemy. Otherwise it uses
                                ' getCreationPos. In both cases the point is raised 50 units,
                                ' dropped to the ground and lifted 1 unit.
                                If hulk.Position.DistanceTo(Game.Player.Character.Position) > 100 Then
                                    eGPos = getGroundPos(hulk.Position.Around(35) + Vector3.WorldUp * 50) + Vector3.WorldUp
                                Else
                                    eGPos = getGroundPos(eGPos + Vector3.WorldUp * 50) + Vector3.WorldUp
                                End If

                                ' mRandom.Next excludes the upper bound, so any index from 0 to
                                ' Count - 1 can be chosen.
                                Dim newPed As Ped = World.CreatePed(troopModelList(mRandom.Next(0, troopModelList.Count)), eGPos)

                                If Exists(newPed) Then

                                    addAttacker(newPed)

                                    ' About 30% of spawned troops get a carbine rifle and the rest
                                    ' an assault rifle, each with 1000 rounds.
                                    If mRandom.NextDouble() < 0.3 Then
                                        Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, newPed, getHashKey("WEAPON_CARBINERIFLE"), 1000, False, True)
                                    Else
                                        Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, newPed, getHashKey("WEAPON_ASSAULTRIFLE"), 1000, False, True)
                                    End If

                                End If

                            End If

                            ' Cops, army and SWAT peds within 15 units are passed to addAttacker
                            ' on every wrap, whether or not they were already handled.
                            For Each nearbyPed As Ped In World.GetNearbyPeds(hulk, 15)

                                If Exists(nearbyPed) AndAlso (getPedType(nearbyPed) = pedType.Cop OrElse getPedType(nearbyPed) = pedType.Army OrElse getPedType(nearbyPed) = pedType.SWAT) Then
                                    addAttacker(nearbyPed)
                                End If

                            Next

                        End If

                    Else

                        ' For a player instance, gx is walked from the end so RemoveAt does not
                        ' shift entries still to visit.
                        For i = gx.Count - 1 To 0 Step -1

                            Try
                                If Exists(gx(i)) AndAlso gx(i).IsDead Then
                                    gx(i).MarkAsNoLongerNeeded()
                                    ' The throw sends a dead ped into the same Catch that removes
                                    ' it. Any other exception raised while reading the entry also
                                    ' removes it, while a ped that no longer exists stays in the
                                    ' list.
                                    Throw New Exception("dead")
                                End If
                            Catch ex As Exception
                                gx.RemoveAt(i)
                            End Try

                        Next

                    End If

                End If

            End If

            ' A Mod 500 check on the accumulated Double is true only when tickSinceLastJump is an exact multiple
            ' of 500, which includes the frame it was reset to 0.
            If bUsingCustomModelProps AndAlso tickSinceLastJump Mod 500 = 0 Then
                customModelPropTick(True)
            End If

            ' These fields are a per-tick snapshot. forwardVel is the velocity with Z zeroed, so
            ' its length is horizontal speed, used by footstepTick and sprintBoostTick.
            groundPos = getGroundPos(hulk.Position + Vector3.WorldUp)

            alive = hulk.IsAlive

            inAir = isEntInAir(hulk)
            inAirAux = inAir

            inWater = hulk.IsInWater
            isRagdoll = hulk.IsRagdoll
            isGettingUp = hulk.IsGettingUp
            isGettingIntoVeh = hulk.IsGettingIntoAVehicle
            currentVeh = hulk.CurrentVehicle
            velocity = hulk.Velocity
            forwardVel = velocity
            forwardVel.Z = 0

            ' Explosion damage and thrown-entity hits are checked even while powers are off.
            checkExplosionDamage()
            thrownEntityHitTick()

            For i = vehicleImpactList.Count - 1 To 0 Step -1

                Try
                    ' The empty Catch keeps one failing impact entry from stopping the rest.
                    vehicleImpactList(i).tick()
                Catch ex As Exception

                End Try

            Next

            If bPowersOn Then

                ' On death, release the lifted entity, drop the baseball and reset ij and ai_bChargingThunderClap
                ' before powers go off. A player instance exits here.
                If hulk.IsDead Then

                    Try

                        If isLifting() Then
                            leaveLiftedEntity()
                        End If

                    Catch ex As Exception

                    End Try

                    If Exists(baseball) Then
                        discardBaseball()
                    End If

                    If ij <> -1 Then
                        ij = -1
                        ai_bChargingThunderClap = False
                    End If

                    kf = False

                    If bPlayer Then
                        disablePowers()
                        ' playerHulk is cleared after powers are disabled and before the ped is
                        ' killed.
                        playerHulk = Nothing

                        hulk.Kill()

                        Exit Sub
                    End If

                End If

                If Not bPlayer Then

                    If hulk.IsDead Then

                        ' gv holds last cycle's health. A drop larger than gw in one step calls
                        ' recoverHulk and ends the tick on both branches.
                        If gv - hulk.Health > gw Then
                            recoverHulk()
                            If Exists(hulk) Then
                                Exit Sub
                            Else
                                Exit Sub
                            End If
                        End If

                        If blipExists(fg) Then
                            ' A dead enemy that did not trigger recovery loses its blip, is
                            ' cleared as a heavy enemy and removes itself from hulkList before the
                            ' tick ends.
                            fg.Remove()
                        End If

                        clearHeavyEnemy(hulk)
                        hulkList.Remove(Me)

                        Exit Sub

                    Else

                        ' Example: with gv = 1000 and current health 700, a gw of 200 gives 300 >
                        ' 200, so recoverHulk runs.
                        If gv - hulk.Health > gw Then
                            recoverHulk()
                            If Exists(hulk) Then
                                Exit Sub
                            End If
                        End If

                        ' gv is updated only when no recovery ran, so the next tick compares
                        ' against this tick's health.
                        gv = hulk.Health

                    End If

                End If

                If hulk.IsAttached() Then
                    ' Attached peds get a longer ragdoll-avoid duration, 5000 instead of 2000.
                    avoidRagdoll(hulk, 5000, False)
                Else
                    avoidRagdoll(hulk, 2000, False)
                End If

                ' gt is true for 200 ms after timerAttacking is stamped.
                gt = Now.Subtract(timerAttacking).TotalMilliseconds < 200

                ' These feature ticks run after the death checks and the state snapshot, so a dead
                ' or recovered instance never reaches them in the same pass.
                fallAndLandingTick()
                jumpTick()
                checkVehicleContacts()
                checkShoveTargets()
                shoveAttackTick(False)
                meleeMovesTick()
                thunderClapTick()
                updateLiftedEntity()
                shoutTick()
                baseballAttackTick()
                sprintBoostTick()
                footstepTick()

                'YANG NO NECESITAN EJECUTARSE 100%

                If tickSinceLastJump Mod 500 = 0 Then
                    thrownTrainsTick()
                End If

                ' aiTick runs after the player-facing feature ticks and before the timed entity
                ' lists.
                aiTick()

                For i = ix.Count - 1 To 0 Step -1

                    Try
                        ix(i).tick()
                    Catch ex As Exception

                    End Try

                Next

                ' Each entry of ji runs inside its own Try, so a throwing entry is skipped without
                ' stopping the loop.
                For i = ji.Count - 1 To 0 Step -1

                    Try
                        ji(i).tick()
                    Catch ex As Exception

                    End Try

                Next

                ' Because the counter restarts at 0 on each wrap, this fires at most ten times per
                ' wrap: at 0, 100, up to 900, and only when the counter lands exactly on those
                ' values.
                If tickSinceLastJump Mod 100 = 0 Then

                    customModelPropTick(False)
                    hulk.ClearBloodDamage()

                End If

                If madAmount >= 1 AndAlso Not jo AndAlso Now.Subtract(gu).TotalMilliseconds > 500 AndAlso liftEntStep = -1 AndAlso Not thrownEntInProgress AndAlso Not isPerformingMeleeMove() AndAlso canAct() Then

                    ' madAmount is consumed whenever the gate passes. The shout itself also needs
                    ' more than 5000 ms since gm, so anger can be spent without a shout.
                    madAmount = 0

                    If Now.Subtract(gm).TotalMilliseconds > 5000 Then

                        shout()

                    End If

                End If

                If timeSinceLastAnimPlay() < 50 Then
                    ' Props are refreshed for 50 ms after any animation starts, so they follow new
                    ' poses.
                    customModelPropTick(True)
                End If

                If tickSinceLastJump Mod 500 = 0 Then
                    ' pruneOwnEntities runs on the same 500-multiple ticks as thrownTrainsTick.
                    pruneOwnEntities()
                    customModelPropTick(True)
                End If

            End If

            ' bRequestPtfxAssets is a one-shot flag, so these assets are requested only once per set.
            If bRequestPtfxAssets Then

                bRequestPtfxAssets = False

                ' Five particle asset sets are requested together. Effects such as the
                ' scr_carsteal3 footstep particle depend on them.
                ptfx_requestAsset("scr_finale2")
                ptfx_requestAsset("scr_reconstructionaccident")
                ptfx_requestAsset("scr_carsteal3")
                ptfx_requestAsset("scr_fbi3")
                ptfx_requestAsset("scr_fbi5a")

            End If

        End Sub

        Private Sub thrownTrainsTick()

            ' Walked from the end with each tick in its own Try. An entry that throws is skipped
            ' and stays in the list.
            For i = thrownTrainList.Count - 1 To 0 Step -1

                Try
                    thrownTrainList(i).tick()
                Catch ex As Exception

                End Try

            Next

        End Sub

        Private Sub footstepTick()

            ' step2err scales the particle and decal sizes, and step2err2 is how far below the ped
            ' the footstep explosion is placed. At rest they are 1 and 35.
            Dim step2err As Double = 1
            Dim step2err2 As Double = 35

            Dim offF As Vector3 = Vector3.Zero

            ' Example: at a horizontal speed of 12, step2err is 1.5 and step2err2 is 25. That
            ' gives decals of 1.125, particles at scale 0.375 and an explosion 25 units down.
            If forwardVel.Length() > 10 Then
                step2err = 1.5
                step2err2 = 25
            ElseIf forwardVel.Length() > 4 Then
                step2err = 1.25
                step2err2 = 30
            End If

            If forwardVel.Length() > 0.5 Then
                ' The decal is pushed ahead along the facing by speed × 0.35, capped at 1. A speed
                ' of 2 gives 0.7, and any speed of about 2.86 or more gives 1.
                offF = RotationToDirection(hulk.Rotation) * System.Math.Min(1, forwardVel.Length() * 0.35)
            End If

            'peds

            If pedStep(hulk, True) Then
                ' The left-foot and right-foot blocks differ only in the bone used. Each footstep
                ' explosion uses the Bullet type at size 0.1 under the ped.
                addExplosion(hulk.Position + Vector3.WorldDown * step2err2, TExplosionType.Bullet, 0.1, 0, False, True, Nothing)
                ptfx_triggerOnPedBone(hulk, 14201, "scr_carsteal4_tyre_spiked", "scr_carsteal3", New Vector3(0, 0, 0), New Vector3(90, 0, 0), 0.25 * step2err)
                addDecal(hulk.GetBoneCoord(Bone.SKEL_L_Foot) + offF, TDecalTypes.bang_concrete_bang, 0.75 * step2err, 0.75 * step2err, 20, 1, 0.1, 0.1, 0.1)
            End If

            If pedStep(hulk, False) Then
                addExplosion(hulk.Position + Vector3.WorldDown * step2err2, TExplosionType.Bullet, 0.1, 0, False, True, Nothing)
                ptfx_triggerOnPedBone(hulk, 52301, "scr_carsteal4_tyre_spiked", "scr_carsteal3", New Vector3(0, 0, 0), New Vector3(90, 0, 0), 0.25 * step2err)
                addDecal(hulk.GetBoneCoord(Bone.SKEL_R_Foot) + offF, TDecalTypes.bang_concrete_bang, 0.75 * step2err, 0.75 * step2err, 20, 1, 0.1, 0.1, 0.1)
            End If

        End Sub

        Private Sub sprintBoostTick()

            ' The boost needs bMoveUpPressed and bSprintPressed for a player, or hb, plus canAct(), and
            ' the character must be on the ground.
            If (bPlayer AndAlso bMoveUpPressed AndAlso bSprintPressed OrElse hb) AndAlso canAct() AndAlso Not inAir Then

                ' Non-player boosts push along the ped's own facing. A player's facing is replaced
                ' by the camera direction below.
                Dim direction As Vector3 = RotationToDirection(hulk.Rotation)

                If bPlayer Then
                    direction = GameplayCamera.Direction
                    ' A player steers by camera direction, reversed when isLookingBehind() is true and
                    ' flattened to the horizontal plane.
                    If isLookingBehind() Then
                        direction *= -1
                    End If
                    direction.Z = 0
                End If

                Dim suggestedHeading As Double = directionToHeading(direction)
                ' The current heading comes from the normalized horizontal velocity and is
                ' compared with the wanted direction.
                Dim currentHeading As Double = directionToHeading(Vector3.Normalize(forwardVel))

                Dim difHeading As Double = System.Math.Abs(suggestedHeading - currentHeading)
                ' Folds the difference into 0–180. For example, headings of 350 and 10 give 340,
                ' which becomes 20.
                If difHeading > 180 Then difHeading = 360 - difHeading

                ' A player may boost while turning up to 160 degrees away from the motion. A
                ' non-player must be within 65 degrees.
                If bPlayer AndAlso difHeading < 160 OrElse difHeading < 65 Then

                    ' The boost applies only between speeds 4 and 15. Outside that band the boost
                    ' decays instead.
                    If forwardVel.Length() > 4 AndAlso forwardVel.Length() < 15 Then

                        hulk.ApplyForce(direction * hc)
                        hulk.Velocity = hulk.Velocity
                        If hc < 2 Then
                            ' hc grows by 0.01 per boosted tick. Starting from 0 it needs about
                            ' 200 ticks to reach 2, and it then stops growing.
                            hc += 0.01
                        End If

                    Else
                        decaySprintBoost()
                    End If

                Else
                    decaySprintBoost()
                End If

            Else
                decaySprintBoost()
            End If

        End Sub

        Private Sub decaySprintBoost()
            If hc > 0 Then
                ' Each call without a boost removes 0.035. A value of 0.01 drops to −0.025 and
                ' then stays there, because the check needs hc > 0.
                hc -= 0.035
            End If
        End Sub

        Private Sub startBaseballAttack(ByVal target As Entity)

            ' Starts at most once per 500 ms, never while an attack is flagged by hm, and never
            ' while inAir.
            If Now.Subtract(gu).TotalMilliseconds < 500 OrElse hm OrElse inAir Then
                Exit Sub
            End If

            ' The stamp in gu is also read by the shout gate in htick, which waits more than 500
            ' ms after it.
            gu = Now

            Dim s As Double = mRandom.NextDouble()

            ' Moves the baseball to the right hand in the swing pose. endBaseballAttack puts it
            ' back with a slightly different rotation.
            attachEntToEnt(baseball, hulk, 0, getPedBoneIndex(hulk, Bone.SKEL_R_Hand), BDAAA, New Vector3(-80, 90, 0), False, False, False, False, True)

            ' hl and hi hold defaults that the chosen branch may overwrite. In baseballAttackTick,
            ' hi is the clip speed and hl the point where the clip briefly slows.
            hl = 1
            hi = 1.25

            ' The odds are 20% ground_attack_0, 20% long_0_attack, 40% short_0_attack and 20%
            ' ground_attack_on_spot. In baseballAttackTick the clip starts at hf, the hit fires at
            ' hg and the clip ends at hh.
            If s < 0.2 Then
                he = "ground_attack_0"
                hf = 0.05
                hg = 0.219
                hh = 0.529
                hl = 0.1
                hj = Vector3.WorldDown
                hk = 15
                hl = hg
            ElseIf s < 0.4 Then
                he = "long_0_attack"
                hf = 0.1
                hg = 0.2495
                hh = 0.4195
                hl = 0.15
                hj = Vector3.WorldUp + Vector3.Normalize(hulk.GetOffsetInWorldCoords(Vector3.RelativeLeft) - hulk.Position)
                hk = 0
            ElseIf s < 0.8 Then
                he = "short_0_attack"
                hf = 0.1
                hg = 0.214
                hh = 0.444
                hl = 0.15
                hj = Vector3.WorldUp * 1.5 + Vector3.Normalize(hulk.GetOffsetInWorldCoords(Vector3.RelativeLeft) - hulk.Position) * 2
                ' Example: s = 0.55 picks short_0_attack. The clip starts at 0.1, hits at 0.214,
                ' slows at 0.15, ends at 0.444, and the heading is turned −10 degrees.
                hk = -10
            Else
                he = "ground_attack_on_spot"
                hf = 0.21
                hg = 0.341
                hh = 0.471
                hl = 0.22
                hj = Vector3.WorldDown
                hk = 0
            End If

            If bPlayer AndAlso Not isLookingBehind() Then
                ' A player swings along the camera unless looking behind. Otherwise the heading
                ' comes from directionToTarget, and hk is added in both cases.
                hulk.Heading = directionToHeading(GameplayCamera.Direction) + hk
            Else
                hulk.Heading = directionToHeading(directionToTarget(Nothing)) + hk
            End If

            anim_playPedAnimSecure(hulk, dn.dict, he, 8, animFlags.normal, False)

            customModelPropTick(True)

            ' hm blocks another start until endBaseballAttack clears it.
            hm = True

        End Sub

        Private Function ensureImpactVehicle() As Boolean

            ' The stretch vehicle is created only when hd is missing. Script.Wait yields the
            ' script between the model request and the creation.
            If Not Exists(hd) Then

                Dim stretchModel As New Model("stretch")
                stretchModel.Request()

                Script.Wait(10)

                hd = World.CreateVehicle(stretchModel, getCreationPos(15, 15))

                Script.Wait(10)

            End If

            Dim bCreated As Boolean = Exists(hd)

            If bCreated Then

                hd.IsVisible = False

                ' Each call reattaches hd to the ped, 4 units up, 3.5 forward and 0.2 left, even
                ' when the vehicle already existed.
                attachEntToEnt(hd, hulk, 0, 0, Vector3.WorldUp * 4 + Vector3.RelativeFront * 3.5 + Vector3.RelativeLeft * 0.2, Vector3.Zero, False, False, False, False, True)

                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, hd, 1000.0)
                setEntityProofs(hd, True, True, True, True, True, True, False, False)

                Native.Function.Call(Hash.SET_VEHICLE_CAN_BE_VISIBLY_DAMAGED, hd, False)

                ' Adds the vehicle to io only if isOwnEntity rejects it, so repeated calls avoid
                ' duplicates.
                If Not isOwnEntity(hd) Then
                    io.Add(hd)
                End If

            End If

            ' The result tells the caller whether hd exists after the attempt.
            Return bCreated

        End Function

        Private Sub endBaseballAttack()

            ' Clearing hm first lets a new attack start even if the vehicle steps below do not
            ' run.
            hm = False

            If Exists(baseball) Then
                attachEntToEnt(baseball, hulk, 0, getPedBoneIndex(hulk, Bone.SKEL_R_Hand), BDAAA, New Vector3(-85, 100, 0), False, False, False, False, True)
            End If

            If Not ensureImpactVehicle() Then

                ' If the vehicle could not be made, the attack still ends with the baseball held
                ' in the hand.
                Exit Sub

            End If

            hd.Detach()
            ' Between attacks the hidden vehicle is detached, moved to the world origin and
            ' frozen. Its collision with the ped is turned off.
            hd.Position = Vector3.Zero
            hd.FreezePosition = True
            Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, hd, hulk, False)

        End Sub

        ''' <summary>
        ''' endBaseballAttack runs first so any attack ends before the baseball is released.
        ''' </summary>
        Public Sub discardBaseball()

            endBaseballAttack()

            If Exists(baseball) Then

                baseball.Detach()

                ' Script.Wait(0) yields one frame after detaching, before the position is read for
                ' the bullet and explosion.
                Script.Wait(0)

                Dim b As Vector3 = baseball.Position
                Dim r As Vector3 = baseball.Position.Around(0.1) + Vector3.WorldUp

                ' A bullet is fired from the baseball to a point about 1 unit above it, with an
                ' explosion at the same spot.
                fireSingleBullet(b, r, Nothing, 1000, 500, ep, True, True, False, True)

                addExplosion(b, TExplosionType.Bike, 0.1, 0, False, False, Nothing)

                Script.Wait(10)

                baseball.Velocity = Vector3.WorldDown * 5
                baseball.ApplyForce(Vector3.WorldDown * 5)

                ' gy and timerIgnoreLift are stamped as the baseball is dropped. Once baseball is
                ' set to Nothing, later calls only run endBaseballAttack.
                gy = Now

                baseball = Nothing

                timerIgnoreLift = Now
            End If

        End Sub

        Public Sub playAttackSound()

            If attackSoundList.Count > 0 Then

                Try
                    ' BEAAA is refilled only when empty, with attackSoundList entries in random
                    ' order and each picked once. Each call plays and removes the first one, so a
                    ' sound repeats only after the list is used up.
                    If BEAAA.Count = 0 Then
                        Do While BEAAA.Count < attackSoundList.Count

                            Dim i As Integer = mRandom.Next(0, attackSoundList.Count)

                            If Not BEAAA.Contains(attackSoundList(i)) Then
                                BEAAA.Add(attackSoundList(i))
                            End If

                        Loop
                    End If

                    play3DSound(BEAAA(0), hulk.Position, False, bPlayer)
                    BEAAA.RemoveAt(0)

                Catch ex As Exception

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Picks any shout sound at random. Returns Nothing when the list is empty or playback
        ''' throws.
        ''' </summary>
        Private Function playShoutSound() As T3DSoundPlayer
            If shoutSoundList.Count > 0 Then
                Try
                    Return play3DSound(shoutSoundList(mRandom.Next(0, shoutSoundList.Count)), hulk.Position, False, bPlayer)
                Catch ex As Exception

                End Try
            End If
            Return Nothing
        End Function

        Private Function isIntact(ByVal target As Entity) As Boolean
            If Exists(target) AndAlso _
                Native.Function.Call(Of Double)(Hash.GET_OBJECT_FRAGMENT_DAMAGE_HEALTH, target, 1) > 0.5 Then
                Return True
            End If
            Return False
        End Function

        Private Sub baseballAttackTick()

            ' hn ends the attack once more than 1000 ms have passed since CEAA1.
            If hn Then
                If Now.Subtract(CEAA1).TotalMilliseconds > 1000 Then
                    hn = False
                    endBaseballAttack()
                End If
            End If

            ' Nothing below runs while the ped is airborne. The swing pauses mid-air and resumes
            ' on landing.
            If Not inAir Then

                If Entity.Exists(baseball) Then

                    If Not baseball.IsAttached() Then
                        ' A detached baseball is reattached to the hand for an AI ped. A player
                        ' drops it instead.
                        If Not bPlayer Then
                            attachEntToEnt(baseball, hulk, 0, getPedBoneIndex(hulk, Bone.SKEL_R_Hand), BDAAA, New Vector3(-80, 90, 0), False, False, False, False, True)
                        Else
                            discardBaseball()
                            Exit Sub
                        End If
                    End If

                    ' The baseball is kept only while isIntact accepts it and the character lives.
                    If isIntact(baseball) AndAlso Not hulk.IsDead Then
                    Else
                        discardBaseball()
                        Exit Sub
                    End If

                    If anim_isPlayingPedAnim(hulk, dn.dict, he, 1) Then

                        customModelPropTick(True)

                        Dim attackAnimTime As Double = anim_getAnimTime(hulk, dn.dict, he)

                        ' Past hh the clip is stopped, a Bike-type explosion is placed 15 units
                        ' below the ped, and the attack ends.
                        If attackAnimTime > hh Then
                            anim_stopPedAnim(hulk, dn.dict, he, 2)
                            addExplosion(hulk.Position + Vector3.WorldDown * 15, TExplosionType.Bike, 0.1, 0, False, False, hulk)
                            endBaseballAttack()

                        End If

                        ' Skips the wind-up. Any time below hf is moved forward to hf.
                        If attackAnimTime < hf Then
                            anim_setAnimTime(hulk, dn.dict, he, hf)
                        End If

                        ' Slows the clip to 0.25 in a narrow window just after hl. For
                        ' short_0_attack (hl 0.15), a time of 0.153 plays at 0.25 and 0.16 plays
                        ' at hi, 1.25.
                        If hl < 1 AndAlso attackAnimTime > hl AndAlso System.Math.Abs(attackAnimTime - hl) < 0.005 Then
                            anim_setAnimSpeed(hulk, dn.dict, he, 0.25)
                        Else
                            anim_setAnimSpeed(hulk, dn.dict, he, hi)
                        End If

                        ' CDAA1 works as an edge flag. The sound and performSmashHit fire once when the
                        ' time crosses hg, and the flag re-arms while the time is below hg.
                        If attackAnimTime > hg Then
                            If Me.CDAA1 Then
                                Me.CDAA1 = False
                                playAttackSound()
                                performSmashHit()
                            End If
                        Else
                            Me.CDAA1 = True
                        End If

                    Else

                        ' If the clip ended after the hit had fired, re-arm the flag and end the
                        ' attack through endBaseballAttack once.
                        If Me.CDAA1 = False Then
                            Me.CDAA1 = True
                            endBaseballAttack()
                        End If

                        ' hm is cleared whenever the attack clip is not playing, so a clip cut
                        ' short elsewhere does not block the next start.
                        hm = False

                    End If

                End If

            End If

        End Sub

    End Class

End Class
