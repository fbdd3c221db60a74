' Runs one melee swing for a ped and applies its hits to peds, vehicles and props. attack starts
' the swing: it picks the target, plays the attack animation, turns and launches the user, and
' resets the per-swing state. tick is then called repeatedly; it reads the animation time to pace
' the swing, pull the user toward the target, and strike everything in reach during the hit
' window. Each struck entity is queued in HULKv.victimList with the shared vOffset as its flight
' direction. The swing ends through endAttack or through the abort path in tick, and
' bMeleeHitScheduled keeps that cleanup to a single run.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class HULKv
    Inherits Script

    Partial Public Class TMeleeAttack
        Dim mw As THelper.TAnimDict
        Dim mx As Vector3
        Dim my As Boolean
        Dim mz As Double
        Dim na As DateTime
        Dim nc As List(Of Integer)
        Shared B30AA As Vector3

        Dim C30A1 As Boolean
        Dim nd As Double
        Dim ne As Vector3
        Shared nb As Double

        ''' <summary>
        ''' Advances the swing by one step per call. Timing comes from the wall clock
        ''' (timerHitCombo) and from the animation's own time, not from a call count, and any
        ''' exception falls through to the same cleanup as an abort.
        ''' </summary>
        Public Sub tick()
            Try
                If (Not bPerformingMeleeAttack) Then
                    ' When the attack flag is off, this only waits for the endFinishTime check to
                    ' fail. bMeleeHitScheduled set means cleanup has already run and must not run twice.
                    If (Not (bMeleeHitScheduled OrElse THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, anim, endFinishTime))) Then
                        endAttack()
                    End If
                    Exit Sub
                End If

                ' A user that ragdolls, gets up, enters or sits in a vehicle, or dies abandons the
                ' attack. bMeleeHitScheduled keeps the cleanup to one run.
                If (user.IsRagdoll OrElse user.IsGettingUp OrElse user.IsGettingIntoAVehicle OrElse user.IsDead OrElse user.IsInVehicle()) Then
                    ' Ragdoll is re-enabled on every tick that meets an abort condition, even
                    ' after the one-time cleanup has already run.
                    user.CanRagdoll = True
                    THelper.allowRagdoll(user)
                    If (Not bMeleeHitScheduled) Then
                        bMeleeHitScheduled = True
                        bPerformingMeleeAttack = False
                        targetsHit.Clear()
                        user.Task.ClearAnimation(attackAnimDict.dict, anim)
                        THelper.enablePedAmbAnims(user)
                    End If
                End If

                Dim bIsPlayingDefaultAnim As Boolean = THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, anim, 1)
                ' Milliseconds since attack stamped timerHitCombo, so the limits below count from
                ' the start of the swing.
                Dim elapsed As Double = DateTime.Now.Subtract(timerHitCombo).TotalMilliseconds
                ' With a time coefficient of 1, a swing is cut off after 10 seconds in any case.
                ' It is also cut off after 1 second if the animation is not playing. For example,
                ' at 1200 ms with no animation the swing is cancelled.
                If (elapsed > (10000 * THelper.getTimeCoef())) OrElse (elapsed > 1000 AndAlso Not bIsPlayingDefaultAnim) Then
                    bPerformingMeleeAttack = False
                    bMeleeHitScheduled = True
                    targetsHit.Clear()
                    user.Task.ClearAnimation(attackAnimDict.dict, anim)
                    THelper.enablePedAmbAnims(user)
                    Exit Sub
                ElseIf (elapsed < 100 OrElse bIsPlayingDefaultAnim = False) Then
                    Exit Sub
                End If

                ' While this check holds, the swing is active and is driven below; once it fails,
                ' the Else branch finishes the attack through endAttack.
                If (THelper.anim_isPlayingPedAnim(user, attackAnimDict.dict, anim, endAttackTime)) Then
                    user.CanRagdoll = False
                    ' The no-ragdoll guard is renewed on every active tick, so it lasts as long as
                    ' the swing does.
                    THelper.avoidRagdoll(user, 5000, False)
                    If (Not bGroundSpotAttack) Then
                        ' groundSpotTarget (the pAttackDir given to attack) is applied as a force
                        ' on every active tick unless bGroundSpotAttack is set.
                        user.ApplyForce(groundSpotTarget)
                    End If
                    If (THelper.Exists(target)) Then
                        ' Refreshed on every tick while the target exists, so despite its name
                        ' targetOrigPos follows the target's current position.
                        targetOrigPos = target.Position
                    End If
                    ' Effective speed is playSpeed * meleeSpeedBuffer * speedCoef. For example, 1.2 * 0.5 * 1.0
                    ' gives 0.6.
                    THelper.anim_setAnimSpeed(user, attackAnimDict.dict, anim, (playSpeed * meleeSpeedBuffer) * speedCoef)
                    Dim animTime As Double = THelper.anim_getAnimTime(user, attackAnimDict.dict, anim)
                    ' An anim time that has not changed since the last tick is treated as stalled,
                    ' and the animation is stopped. attack sets groundSpotSchedule to -1 so the first tick never
                    ' matches.
                    If (animTime = groundSpotSchedule) Then
                        THelper.anim_stopPedAnim(user, attackAnimDict.dict, anim, 2)
                        Exit Sub
                    Else
                        groundSpotSchedule = animTime
                    End If
                    If (chargeTime > -1) Then
                        ' Near chargeTime the factor falls by 0.1 per tick, to no less than 0.05,
                        ' holding the pose. Elsewhere it rises by 0.1 per tick back to 1. A
                        ' chargeTime of -1 skips this.
                        If (System.Math.Abs(animTime - chargeTime) < 0.017) Then
                            If (meleeSpeedBuffer > 0.05) Then
                                meleeSpeedBuffer = System.Math.Max(0.05, meleeSpeedBuffer - 0.1)
                            Else
                                meleeSpeedBuffer = 0.05
                            End If
                        Else
                            If (meleeSpeedBuffer < 1) Then
                                meleeSpeedBuffer += 0.1
                            Else
                                meleeSpeedBuffer = 1.0R
                            End If
                            ' Before hitTime, a user more than 1 m from the target and not
                            ' touching it is pushed toward it. The force is scaled by the FPS
                            ' coefficient and a ped target is slowed by half. Otherwise the user
                            ' keeps only 30% of its speed, which stops the lunge once contact is
                            ' made.
                            If (animTime < hitTime AndAlso THelper.Exists(target) AndAlso targetOrigPos.DistanceTo(user.Position) > 1 AndAlso (Not target.IsTouching(user)) AndAlso (Not user.IsTouching(target))) Then
                                user.ApplyForce((targetOrigPos - user.Position) * CSng(THelper.getFPSCoef()))
                                If (THelper.isPed(target)) Then
                                    target.Velocity *= 0.5F
                                End If
                            Else
                                user.Velocity *= 0.3F
                            End If
                        End If
                    End If
                    ' In the last 0.05 of animation time before or after hitTime, the user turns a
                    ' little toward the target each tick.
                    If (System.Math.Abs(animTime - hitTime) < 0.05 AndAlso THelper.Exists(target)) Then
                        Dim toTarget As Vector3 = Vector3.Normalize(targetOrigPos - user.Position)
                        Dim facing As Vector3 = THelper.RotationToDirection(user.Rotation)

                        ' Turns 5% of the way per tick. For example, facing (1,0,0) with the
                        ' target along (0,1,0) becomes (0.95,0.05,0).
                        facing += (toTarget - facing) * 0.05F
                        target.Velocity *= 0.9F
                        user.Heading = CSng(THelper.directionToHeading(facing))
                    End If
                    ' Works like the chargeTime block but can slow the animation almost to a stop,
                    ' to a factor of 0.01. When both blocks are active and away from their marks,
                    ' the factor rises by 0.1 twice in one tick.
                    If (holdTime > -1) Then
                        If (System.Math.Abs(animTime - holdTime) < 0.017) Then
                            If (meleeSpeedBuffer > 0.01) Then
                                meleeSpeedBuffer = System.Math.Max(0.01, meleeSpeedBuffer - 0.1)
                            Else
                                meleeSpeedBuffer = 0.01
                            End If
                        Else
                            If (meleeSpeedBuffer < 1) Then
                                meleeSpeedBuffer += 0.1
                            Else
                                meleeSpeedBuffer = 1.0R
                            End If
                        End If
                    End If

                    ' The hit window (within 0.017 of hitTime) can hold for several ticks in a
                    ' row. targetsHit keeps the handles already struck, so each entity is hit once per
                    ' attack, and bRegisteredHit lets the sound play only once.
                    If (System.Math.Abs(animTime - hitTime) < 0.017) Then
                        If (bRegisteredHit) Then
                            bRegisteredHit = False
                            getHulkInstance().playAttackSound()
                        End If
                        ' The chosen target is struck if it is within 2 m or counted as in front
                        ' within 2 m. Vehicles, peds and anything else take different hit
                        ' routines.
                        If (THelper.Exists(target) AndAlso (target.Position.DistanceTo(user.Position) < 2 OrElse THelper.isEntityInFront(user, target, 2))) Then
                            If (Not targetsHit.Contains(target.Handle)) Then
                                targetsHit.Add(target.Handle)
                                If (THelper.isVehicle(target)) Then
                                    hitVehicle(CType(target, Vehicle))
                                ElseIf (THelper.isPed(target)) Then
                                    hitPed(CType(target, Ped))
                                Else
                                    ' Anything that is neither a vehicle nor a ped is cast to Prop
                                    ' and freed from its attachment before hitProp.
                                    target.Detach()
                                    hitProp(CType(target, Prop))
                                End If
                            End If
                            ' Slowed and faced again on every tick of the window, even when the
                            ' target was already struck.
                            target.Velocity *= 0.9F
                            If (getHulkInstance().bPlayer) Then
                                GameplayCamera.Shake(CameraShake.MediumExplosion, 0.05F)
                            End If
                            Dim toTarget As Vector3 = Vector3.Normalize(targetOrigPos - user.Position)
                            Dim facing As Vector3 = THelper.RotationToDirection(user.Rotation)
                            facing += (toTarget - facing) * 0.05F
                            user.Heading = CSng(THelper.directionToHeading(facing))
                        End If
                        ' One metre along the user's local Y axis, that is, straight ahead of the
                        ' user.
                        Dim hitPoint As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 1, 0)
                        ' Peds within 2 m of the user and within 1 m of that point are hit as
                        ' well, unless they sit in a vehicle, are the user, or were struck
                        ' already. A failure on one ped only skips that ped.
                        For Each nearPed As Ped In World.GetNearbyPeds(user, 2)
                            Try
                                If (THelper.Exists(nearPed) AndAlso (Not targetsHit.Contains(nearPed.Handle)) AndAlso nearPed.Position.DistanceTo(hitPoint) < 1 AndAlso (Not THelper.Exists(nearPed.CurrentVehicle)) AndAlso nearPed.Handle <> user.Handle) Then
                                    targetsHit.Add(nearPed.Handle)
                                    hitPed(nearPed)
                                    ' If the ped was the main target, the target is cleared so it
                                    ' is not handled as the target again this swing.
                                    If (target IsNot Nothing AndAlso nearPed.Handle = target.Handle) Then
                                        target = Nothing
                                    End If
                                    If (getHulkInstance().bPlayer) Then
                                        GameplayCamera.Shake(CameraShake.MediumExplosion, 0.05F)
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                        Dim origin As Vector3 = user.Position
                        Dim forward As Vector3 = THelper.RotationToDirection(user.Rotation)
                        ' The probe runs from 0.2 m behind the user and 1 m up, toward a point 1.5
                        ' m ahead.
                        Dim reach As Vector3 = origin + forward * 1.5F

                        Dim hitEntity As Entity
                        ' The end point is swept from 0.3 below to 0.4 above that point in 0.1
                        ' steps. Only vehicles are acted on here.
                        For y As Double = -0.3 To 0.4 Step 0.1
                            hitEntity = THelper.getTargetedDistEntity(origin - forward * 0.2F + Vector3.WorldUp, reach + (Vector3.WorldUp * CSng(y)), 2.5, user, 0)
                            If (THelper.Exists(hitEntity) AndAlso THelper.isVehicle(hitEntity)) Then
                                Dim hitCar As Vehicle = CType(hitEntity, Vehicle)
                                If (THelper.Exists(hitCar) AndAlso (Not targetsHit.Contains(hitCar.Handle))) Then
                                    targetsHit.Add(hitCar.Handle)
                                    hitVehicle(hitCar)
                                    If (target IsNot Nothing AndAlso hitCar.Handle = target.Handle) Then
                                        target = Nothing
                                    End If
                                    If (getHulkInstance().bPlayer) Then
                                        GameplayCamera.Shake(CameraShake.MediumExplosion, 0.05F)
                                    End If
                                End If
                                ' The sweep stops at the first vehicle found, even one already
                                ' struck, so at most one new vehicle is hit per tick.
                                Exit For
                            End If
                        Next y

                        ' The user is damped slightly in the hit window, and halved again when no
                        ' target is left, for example after the target was struck above and
                        ' cleared.
                        user.Velocity *= 0.98F
                        If (Not THelper.Exists(target)) Then
                            user.Velocity *= 0.5F
                        End If

                        ' A non-zero extraAttackerPush adds a forward force, scaled by the FPS
                        ' coefficient, on each hit-window tick.
                        If (extraAttackerPush <> 0) Then
                            user.ApplyForce(THelper.RotationToDirection(user.Rotation) * CSng(extraAttackerPush) * CSng(THelper.getFPSCoef()))
                        End If
                    End If

                Else
                    ' Runs once, because endAttack clears bPerformingMeleeAttack and sets
                    ' bMeleeHitScheduled, which send later ticks to the first branch.
                    endAttack()
                End If

            Catch ex As Exception
                ' Any failure in the tick ends the swing with the same one-time cleanup as an
                ' abort, and ragdoll is always restored.
                user.CanRagdoll = True
                THelper.allowRagdoll(user)
                If (Not bMeleeHitScheduled) Then
                    bMeleeHitScheduled = True
                    bPerformingMeleeAttack = False
                    targetsHit.Clear()
                    user.Task.ClearAnimation(attackAnimDict.dict, anim)
                    THelper.enablePedAmbAnims(user)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns the entry in HULKv.hulkList whose hulk is this user, or Nothing if none matches.
        ''' </summary>
        Private Function getHulkInstance() As THulk
            For Each instance As THulk In HULKv.hulkList
                If (THelper.Exists(instance.hulk) AndAlso instance.hulk.Handle = user.Handle) Then
                    Return instance
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Restores ragdoll and ambient animations, halves the user's speed, clears the per-swing
        ''' hit list, and raises the matching hulk's madAmount.
        ''' </summary>
        Private Sub endAttack()
            user.CanRagdoll = True
            THelper.allowRagdoll(user)
            user.Velocity *= 0.5F
            bPerformingMeleeAttack = False
            bMeleeHitScheduled = True
            targetsHit.Clear()
            user.Task.ClearAnimation(attackAnimDict.dict, anim)
            THelper.enablePedAmbAnims(user)

            Dim found As THulk
            For Each instance As THulk In HULKv.hulkList
                If (instance.hulk.Handle = user.Handle) Then
                    found = instance
                    ' The increase is random in [0, 0.2). For example, a roll of 0.5 adds 0.1.
                    found.madAmount += (0.2 * HULKv.mRandom.NextDouble())
                End If
            Next
        End Sub
        ''' <summary>
        ''' Bleeds, damages, detaches and ragdolls the ped, then queues it to be thrown along
        ''' vOffset.
        ''' </summary>
        Private Sub hitPed(ByVal victimPed As Ped)
            THelper.applyPedBloogDamage(victimPed, "BigRunOverByVehicle")
            ' Next(-10, 11) excludes 11, so a damage of 100 becomes 90 to 110 before the victim's
            ' damage coefficient is applied.
            Dim dmg As Integer = damage + HULKv.mRandom.Next(-10, 11)
            THelper.damagePed(victimPed, dmg * THelper.targetDamCoef(victimPed), 1)
            If (victimPed.IsAttached()) Then
                victimPed.Detach()
            End If
            ' Stun length comes from stunTime, which is converted to Short here.
            THelper.setPedToRagdoll(victimPed, CShort(stunTime), CShort(stunTime), 0, True, True, False)
            Native.Function.Call(Hash.PLAY_PAIN, user)
            ' hitDir is an offset in the user's local frame. Subtracting the user's own origin and
            ' normalising gives that direction in world space.
            Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
            Dim pushDir As Vector3 = Vector3.Normalize(hitPos - Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0))
            ' vOffset is shared and only reset in attack, so each hit adds its unit push direction
            ' and later victims of the same swing fly further along it. For example, with
            ' additionalDir (0,0,1) and a push of (0,1,0), the first victim gets (0,1,1) and the
            ' second (0,2,1).
            vOffset += pushDir
            Dim victim As THelper.TVictim = New THelper.TVictim(victimPed)
            victim.flightDir = vOffset
            victim.hitForceCoef = MELEE_SPEED_COEF
            HULKv.victimList.Add(victim)

            Dim veh As Vehicle = victimPed.CurrentVehicle
            ' When the victim is on a bike or bicycle, every other ped within 15 m of it that
            ' rides the same vehicle is told to leave it and ragdolled for 3 seconds.
            If (THelper.Exists(veh) AndAlso (veh.Model.IsBicycle OrElse veh.Model.IsBike)) Then
                For Each rider As Ped In World.GetNearbyPeds(victimPed, 15)
                    Try
                        If (THelper.Exists(rider) AndAlso rider.CurrentVehicle = veh AndAlso rider.Handle <> user.Handle) Then
                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, rider, veh, 4096)
                            rider.CanRagdoll = True
                            THelper.setPedToRagdoll(rider, 3000, 3000, 0, True, True, False)
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub
        ''' <summary>
        ''' Adds the push to vOffset, wrecks the vehicle, queues it as a flying victim and plays a
        ''' metal-impact effect on the user's fxBone.
        ''' </summary>
        Private Sub hitVehicle(ByVal veh As Vehicle)
            Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
            Dim pushDir As Vector3 = Vector3.Normalize(hitPos - Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0))
            vOffset += pushDir
            ' Each of the eight door slots 0 to 7 breaks on an even random chance, so about half
            ' the doors come off on average.
            For door As Short = 0 To 7
                If (HULKv.mRandom.NextDouble() < 0.5) Then
                    veh.BreakDoor(CType(door, VehicleDoor))
                End If
            Next
            veh.SmashWindow(VehicleWindow.BackLeftWindow)
            veh.SmashWindow(VehicleWindow.BackRightWindow)
            veh.SmashWindow(VehicleWindow.FrontLeftWindow)
            veh.SmashWindow(VehicleWindow.FrontRightWindow)
            Dim victim As THelper.TVictim = New THelper.TVictim(veh)
            victim.flightDir = vOffset
            victim.hitForceCoef = MELEE_SPEED_COEF
            HULKv.victimList.Add(victim)
            THelper.ptfx_triggerOnPedBone(user, CInt(fxBone), "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)

            ' Same bike handling as hitPed, but it searches for riders around the user instead of
            ' around the vehicle.
            If (veh.Model.IsBike OrElse veh.Model.IsBicycle) Then
                For Each rider As Ped In World.GetNearbyPeds(user, 15)
                    Try
                        If (THelper.Exists(rider) AndAlso rider.CurrentVehicle = veh AndAlso rider.Handle <> user.Handle) Then
                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, rider, veh, 4096)
                            rider.CanRagdoll = True
                            THelper.setPedToRagdoll(rider, 3000, 3000, 0, True, True, False)
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub
        ''' <summary>
        ''' Frees a prop so that physics can move it, sets off an explosion owned by the user at its
        ''' position, and queues it to be thrown along vOffset.
        ''' </summary>
        Private Sub hitProp(ByVal hitObject As Prop)
            ' Physics activation is requested before unfreezing so the prop reacts as soon as
            ' FreezePosition is cleared.
            Native.Function.Call(Hash.SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN, hitObject, 1)
            hitObject.Detach()
            hitObject.FreezePosition = False
            Dim pos As Vector3 = hitObject.Position

            ' Collision is requested at the prop's spot so that the thrown prop has world
            ' collision to land on.
            Native.Function.Call(Hash.REQUEST_COLLISION_AT_COORD, pos.X, pos.Y, pos.Z)
            Native.Function.Call(Hash.REQUEST_ADDITIONAL_COLLISION_AT_COORD, pos.X, pos.Y, pos.Z)

            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, user, pos.X, pos.Y, pos.Z, 10, 0.3, 0, 1, 0)

            Dim hitPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, hitDir.X, hitDir.Y, hitDir.Z)
            Dim pushDir As Vector3 = Vector3.Normalize(hitPos - Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, 0, 0))
            vOffset += pushDir
            Dim victim As THelper.TVictim = New THelper.TVictim(hitObject)
            victim.flightDir = vOffset
            victim.hitForceCoef = MELEE_SPEED_COEF
            HULKv.victimList.Add(victim)
            THelper.ptfx_triggerOnPedBone(user, CInt(fxBone), "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5)
        End Sub

        ''' <summary>
        ''' Starts a swing. The target, or pAttackDir when there is no target, decides the heading
        ''' and the launch velocity. pAttackDir defaults to a zero vector.
        ''' </summary>
        Public Sub attack(ByVal eTarget As Entity, ByVal additionalDir As Vector3, Optional pAttackDir As GTA.Math.Vector3 = Nothing)
            target = eTarget
            ' A ped sitting in a vehicle is swapped for its vehicle, so the swing strikes the car.
            If (THelper.Exists(target) AndAlso THelper.isPed(target) AndAlso THelper.Exists(CType(target, Ped).CurrentVehicle)) Then
                target = CType(target, Ped).CurrentVehicle
            End If
            groundSpotTarget = pAttackDir
            bMeleeHitScheduled = False
            bPerformingMeleeAttack = True
            timerHitCombo = DateTime.Now
            targetsHit.Clear()
            user.CanRagdoll = False
            THelper.avoidRagdoll(user, 5000, False)
            THelper.disablePedAmbAnims(user)
            ' All tasks are cleared at once before the attack animation plays, so the animation
            ' does not blend with the user's current task.
            user.Task.ClearAllImmediately()
            THelper.anim_playPedAnim(user, attackAnimDict.dict, anim, 8, CType(flags, THelper.animFlags), False)

            HULKv.escalateWantedLevel(user.Handle)
            If (THelper.Exists(target)) Then
                targetOrigPos = target.Position
                Dim toTarget As Vector3 = Vector3.Normalize(targetOrigPos - user.Position)
                user.Heading = CSng(THelper.directionToHeading(toTarget))
            Else
                user.Heading = CSng(THelper.directionToHeading(groundSpotTarget))
            End If
            If (THelper.Exists(target)) Then
                ' The launch is half the offset to the target. For example, a target 6 m ahead
                ' gives the user 3 m/s toward it.
                user.Velocity = (target.Position - user.Position) * 0.5F
            Else
                ' With no usable target, pAttackDir is the launch velocity and target is set to
                ' Nothing, so later existence checks fail at once.
                user.Velocity = groundSpotTarget
                target = Nothing
            End If
            ' Per-attack state is reset here: vOffset, the stall marker and the sound flag.
            vOffset = additionalDir
            groundSpotSchedule = -1
            bRegisteredHit = True
        End Sub
    End Class

    ''' <summary>
    ''' Holds a model hash and the offset and rotation to use with it, copied as given by the
    ''' constructor.
    ''' </summary>
    Public Class TLiftProp

        Public hash As Integer
        Public offset As Vector3
        Public rotation As Vector3

        Public Sub New(pHash As Integer, pOffset As Vector3, pRotation As Vector3)
            hash = pHash
            offset = pOffset
            rotation = pRotation
        End Sub

    End Class

End Class
