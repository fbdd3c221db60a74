' Picks a target for the computer-controlled Hulk ped and drives its chase and attacks. findTarget
' keeps ai_targetEntity while it exists. Otherwise it searches nearby peds, then vehicles,
' preferring those that damaged or chase him, and sends him toward a street point when nothing
' qualifies. engageTarget reads ai_targetEntity.Position without an existence check, so findTarget
' or another caller must leave a live target before it runs. engageTarget then moves him toward
' it, triggers melee or thunderclap attacks, and chooses vehicles, props, peds or lamp poles to
' pick up. Class fields carry state between calls, including timestamps (fo, fu, C9AA1,
' ai_tickLastThunderClapTry) and counters (ai_iWntChargeCount, gh).
Imports THelper
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.Control
Imports HULKv.TConstants
Imports GTA.Contrib.XInput
Imports NAudio
Imports NAudio.Wave
Imports ScriptHookVDotNet
Imports System.Media
Imports Bass.Net
Imports Un4seen.Bass

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        Private Sub findTarget()

            ' The search only runs when there is no live target, so an existing target is kept
            ' until it stops existing.
            If Not Exists(ai_targetEntity) Then

                Dim nearPeds As New List(Of Entity)

                'entities near him
                For Each nearPed In GTA.World.GetNearbyPeds(hulk, 100)
                    ' Each ped is checked inside its own Try, so an exception from one handle only
                    ' drops that ped from the list.
                    Try
                        ' A ped qualifies if it is alive, visible and unattached, is not
                        ' deferred-ignored, and moves slower than 25. Hulk must also have line of
                        ' sight to it, and it must have the same room key, which keeps interior
                        ' and exterior peds apart. Humans qualify even when airborne; other peds
                        ' only on the ground.
                        If Exists(nearPed) AndAlso nearPed.IsAlive AndAlso nearPed.IsVisible AndAlso Not nearPed.IsAttached AndAlso
                           Not isHandleDeferredIgnored(nearPed.Handle) AndAlso nearPed.Velocity.Length < 25 AndAlso
                           Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, nearPed) AndAlso
                           Native.Function.Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, nearPed) =
                           Native.Function.Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, hulk) AndAlso
                           (nearPed.IsHuman OrElse Not isEntInAir(nearPed)) Then
                            nearPeds.Add(nearPed)
                        End If
                    Catch
                    End Try
                Next

                'peds
                orderListByDistance(nearPeds, hulk.Position, True)
                ' Peds that damaged Hulk get priority, taken in the order orderListByDistance left
                ' the list.
                For Each attacker As Ped In nearPeds
                    Try
                        If Exists(attacker) AndAlso hulk.HasBeenDamagedBy(attacker) Then
                            ' Clearing Hulk's last-damage record stops the same hit from making
                            ' HasBeenDamagedBy pick this attacker again on a later search.
                            Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, hulk)
                            ai_targetEntity = attacker
                            ' The old enemy blip is removed whenever a new target is chosen, so it
                            ' no longer marks the previous enemy.
                            If blipExists(ai_enemyBlip) Then ai_enemyBlip.Remove()
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                ' With no attacker found, the first existing ped in the ordered list becomes the
                ' target.
                If Not Exists(ai_targetEntity) Then 'no target yet
                    For Each candidate As Ped In nearPeds
                        Try
                            If Exists(candidate) Then
                                ai_targetEntity = candidate
                                If blipExists(ai_enemyBlip) Then ai_enemyBlip.Remove()
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If
            End If

            ' Vehicles are searched only when no ped was chosen.
            If Not Exists(ai_targetEntity) Then

                Dim nearVehicles As New List(Of Entity)

                For Each nearVehicle In GTA.World.GetNearbyVehicles(hulk, 100)
                    Try
                        ' A vehicle needs positive petrol tank health and speed under 20, plus the
                        ' same line-of-sight and room-key tests used for peds.
                        If Exists(nearVehicle) AndAlso nearVehicle.IsVisible AndAlso Not nearVehicle.IsAttached AndAlso nearVehicle.PetrolTankHealth > 0 AndAlso
                           Not isHandleDeferredIgnored(nearVehicle.Handle) AndAlso nearVehicle.Speed < 20 AndAlso
                           Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, nearVehicle) AndAlso
                           Native.Function.Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, nearVehicle) =
                           Native.Function.Call(Of Integer)(Hash.GET_ROOM_KEY_FROM_ENTITY, hulk) Then _
                        nearVehicles.Add(nearVehicle)
                    Catch
                    End Try
                Next

                'vehicles
                orderListByDistance(nearVehicles, hulk.Position, True)
                ' Collects handles of heavy cars whose target is Hulk.
                Dim chasingHandles As New List(Of Integer)
                For Each heavyCar In getHeavyCarsList(Nothing)
                    If Exists(heavyCar.veh) AndAlso heavyCar.target.Handle = hulk.Handle Then chasingHandles.Add(heavyCar.veh.Handle)
                Next
                ' Vehicle priority is: a chasing heavy car, then a vehicle that damaged Hulk, then
                ' any qualifying vehicle.
                If chasingHandles.Count > 0 Then
                    For Each chasingVehicle As Vehicle In nearVehicles
                        Try
                            If Exists(chasingVehicle) AndAlso chasingHandles.Contains(chasingVehicle.Handle) Then
                                ai_targetEntity = chasingVehicle
                                If blipExists(ai_enemyBlip) Then ai_enemyBlip.Remove()
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If

                If Not Exists(ai_targetEntity) Then
                    For Each attackerVehicle As Vehicle In nearVehicles
                        Try
                            If Exists(attackerVehicle) AndAlso hulk.HasBeenDamagedBy(attackerVehicle) Then
                                Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, hulk)
                                ai_targetEntity = attackerVehicle
                                If blipExists(ai_enemyBlip) Then ai_enemyBlip.Remove()
                                Exit For
                            End If
                        Catch
                        End Try
                    Next

                    If Not Exists(ai_targetEntity) Then 'no target yet
                        For Each candidateVehicle As Vehicle In nearVehicles
                            Try
                                If Exists(candidateVehicle) Then
                                    ai_targetEntity = candidateVehicle
                                    If blipExists(ai_enemyBlip) Then ai_enemyBlip.Remove()
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If
            End If

            'nothing to chase, wander to nearby street
            If Not Exists(ai_targetEntity) Then
                ' With no target, he jumps to the street position nearest a random point around
                ' him (Around(200)). The Return skips the pickup roll below.
                Dim hulkPos = hulk.Position
                Dim streetPos = GTA.World.GetNextPositionOnStreet(hulkPos.Around(200))
                jump(streetPos, Nothing, True)
                Return
            End If

            ' The ElseIf draws a second random number, so in total 20% of calls try to pick up the
            ' target itself and 0.8 × 0.7 = 56% try a vehicle near a ped target. The remaining 24%
            ' do nothing here.
            If mRandom.NextDouble() < 0.2 Then

                If ((isVehicle(ai_targetEntity) AndAlso DirectCast(ai_targetEntity, Vehicle).IsOnAllWheels) OrElse (isPed(ai_targetEntity) AndAlso Not ai_targetEntity.IsInAir)) AndAlso
                   Not ai_targetEntity.IsInWater Then
                    ' The target is picked up only if it is grounded (a vehicle on all wheels, or
                    ' a ped not in the air) and not in water.
                    setPickupTarget(ai_targetEntity, False)
                End If

            ElseIf mRandom.NextDouble() < 0.7 Then

                If isPed(ai_targetEntity) AndAlso Not ai_targetEntity.IsInAir AndAlso Not ai_targetEntity.IsInWater Then
                    ' For a grounded ped target, the closest vehicle within 20 of Hulk is used as
                    ' the pickup, if he can see it.
                    ai_pickupEntTarget = THelper.getClosestVehicle(hulk, hulk.Position, 20)
                    If Exists(ai_pickupEntTarget) AndAlso Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, ai_pickupEntTarget) Then
                        setPickupTarget(ai_pickupEntTarget, False)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns a unit vector from Hulk to the target, falling back to ai_targetEntity. When
        ''' neither exists, it returns his facing direction from his rotation.
        ''' </summary>
        Private Function directionToTarget(Optional target As Entity = Nothing) As Vector3

            If target Is Nothing Then target = ai_targetEntity

            If Exists(target) Then
                Return Vector3.Normalize(target.Position - hulk.Position)
            Else
                Return RotationToDirection(hulk.Rotation)
            End If
        End Function

        ''' <summary>
        ''' True only when every listed condition allows movement.
        ''' </summary>
        Private Function isFreeToMove() As Boolean
            Return canAct() AndAlso Not inAir AndAlso Not jo AndAlso ij = -1 AndAlso Not hm AndAlso Not isPerformingMeleeMove() AndAlso Not thrownEntInProgress
        End Function

        ''' <summary>
        ''' Returns False while lifting, for a target out of sight, or when there is no target and
        ''' targetPos is zero.
        ''' </summary>
        Private Function tryJumpTo(targetPos As Vector3, target As Entity, jumpFlag As Boolean) As Boolean

            If isLifting() Then Return False

            If Exists(target) Then
                If Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, target) Then
                    ' Casts a thin capsule from 1 to 6 above Hulk, ignoring him. Anything above
                    ' blocks the jump, yet True is still returned.
                    Dim overhead = World.RaycastCapsule(hulk.Position + Vector3.WorldUp, hulk.Position + Vector3.WorldUp * 6, 0.1, IntersectOptions.Everything, hulk)
                    If Not overhead.DitHitAnything Then jump(targetPos, target, jumpFlag)
                    Return True
                End If
            ElseIf targetPos <> Vector3.Zero Then
                ' Without a target there is no line-of-sight or overhead check. Callers that pass
                ' Nothing as the position get Vector3.Zero and so never reach this branch.
                jump(targetPos, target, jumpFlag)
                Return True
            End If
            Return False
        End Function

        Private Sub engageTarget()
            ' Nothing in this method runs unless bPickingUpEntStep is 0, liftEntStep is -1 and thrownEntInProgress is false.
            If bPickingUpEntStep <> 0 OrElse liftEntStep <> -1 OrElse thrownEntInProgress Then Return

            Dim targetPos = ai_targetEntity.Position
            Dim distance As Double = targetPos.DistanceTo(hulk.Position)
            ' When isEntityAhead(ai_targetEntity) holds, the distance counts as 2. That skips the chase
            ' branch and rules out a thunderclap.
            If distance > 2 AndAlso isEntityAhead(ai_targetEntity) Then distance = 2

            ' A pending jump attack is consumed once. The jump goes to ft, ft is cleared, and fo
            ' restarts.
            If ai_bJumpAttack AndAlso isFreeToMove() Then
                ai_bJumpAttack = False
                tryJumpTo(ft, Nothing, False)
                ft = Vector3.Zero
                fo = Now
            ElseIf distance > 2 Then

                If isFreeToMove() Then

                    ' The go-to task is reissued only when more than 200 ms have passed since the
                    ' last animation and either the target has moved over 2 from BBAAA or Hulk is
                    ' almost stopped (forward speed under 0.5). BBAAA holds the target position
                    ' from the last reissue, so the task is not restarted every call.
                    If (THelper.timeSinceLastAnimPlay() > 200 AndAlso (BBAAA.DistanceTo(ai_targetEntity.Position) > 2 OrElse forwardVel.Length < 0.5)) Then
                        hulk.AlwaysKeepTask = True
                        Native.Function.Call(Hash.TASK_GO_TO_ENTITY, hulk, ai_targetEntity, -1, 0.5, 100.0, 0, 1)
                        BBAAA = ai_targetEntity.Position
                    End If

                    ' Stuck detection: fo restarts whenever he moves. After 3000 ms below speed 1,
                    ' he jumps at the target, and resetting fo spaces further tries another 3 s
                    ' apart.
                    If forwardVel.Length < 1 Then
                        If Now.Subtract(fo).TotalMilliseconds > 3000 Then
                            fo = Now
                            tryJumpTo(Nothing, ai_targetEntity, False)
                        End If
                    Else
                        fo = Now
                        ' While he is moving, a target more than 50 away, measured by raw distance
                        ' rather than the clamped one, triggers a jump to close the gap.
                        If ai_targetEntity.Position.DistanceTo(hulk.Position) > 50 AndAlso Not isLifting() Then tryJumpTo(Nothing, ai_targetEntity, False)
                    End If

                    ' hb uses the clamped distance, so it is False for a target counted as ahead.
                    hb = distance > 6
                Else
                    hb = False
                End If
            Else
                hb = False
                fo = Now
            End If

            Dim thunderClap As Boolean = False
            Dim attackRange As Double = 10.0
            ' The 35 s timer only restarts when a thunderclap actually begins, so after 35 s the
            ' 10% roll repeats on every call until it succeeds. A successful roll raises the
            ' attack range from 10 to 20.
            If Not isLifting() AndAlso Not Exists(baseball) AndAlso distance > 2 AndAlso (Now.Subtract(ai_tickLastThunderClapTry).TotalMilliseconds > 35000) Then
                If mRandom.NextDouble() < 0.1 Then
                    thunderClap = True
                    attackRange = 20
                End If
            End If
            ' While lifting, the attack runs at any distance.
            If (distance < attackRange OrElse isLifting()) AndAlso canAct() Then
                If thunderClap Then 'thunderclap
                    If Not ai_bChargingThunderClap Then
                        ai_bChargingThunderClap = True
                        ai_tickLastThunderClapTry = Now
                        thunderClapStart()
                    End If
                Else
                    aiAttackTarget()
                End If
            End If

            ' C9AA1 restarts on every call without a baseball, so it measures how long the current
            ' baseball has existed. fu marks the last call with a baseball and gates the lamp-pole
            ' search below.
            If Not Exists(baseball) Then
                C9AA1 = Now
            Else
                fu = Now

                'so baseball does not last forever
                If Now.Subtract(C9AA1).TotalMilliseconds > 35000 Then
                    C9AA1 = Now
                    ai_iWntChargeCount = 0
                    discardBaseball()
                End If
            End If

            Dim nearVehicle As Vehicle = Nothing
            Dim nearProp As Prop = Nothing
            Dim nearPed As Ped = Nothing
            Dim weaponEntity As Entity = Nothing
            ' The target is out of reach if it is airborne, or more than 3 above the ground 2
            ' units ahead of it. It is also out of reach if it is within 5 horizontally but more
            ' than 1 apart vertically.
            Dim outOfReach As Boolean = ai_targetEntity.IsInAir OrElse ai_targetEntity.Position.Z - getGroundPos(ai_targetEntity.GetOffsetInWorldCoords(Vector3.RelativeFront * 2)).Z > 3 OrElse
                (getDistance2D(ai_targetEntity.Position, hulk.Position) < 5 AndAlso System.Math.Abs(ai_targetEntity.Position.Z - hulk.Position.Z) > 1)

            ' Search radii are the target distance times this factor. For a target 20 away, that
            ' is 6 normally and 200 when out of reach.
            Dim weaponRange As Double = 0.3
            If outOfReach Then weaponRange = 10
            ' The nearest-weapon search runs without a baseball, and only when ai_iWntChargeCount
            ' has reached 3 or the target is out of reach.
            If Not Exists(baseball) AndAlso (ai_iWntChargeCount >= 3 OrElse outOfReach) Then
                Dim candidates As New List(Of Entity)
                nearVehicle = getClosestVehicle(hulk, hulk.Position, ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange)
                nearPed = getClosestPed(hulk, hulk.Position, ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange)
                ' Only the first prop type in liftPropHashList with a match nearby is used.
                For Each liftProp In liftPropHashList
                    nearProp = getClosestProp(liftProp.hash, hulk.Position, ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange * 2, False)
                    If Exists(nearProp) Then
                        candidates.Add(nearProp)
                        Exit For
                    End If
                Next
                If Exists(nearVehicle) Then candidates.Add(nearVehicle)
                If Exists(nearPed) AndAlso nearPed.IsAlive AndAlso Not gj.Contains(nearPed.Handle) Then candidates.Add(nearPed)

                ' Keeps the nearest of at most three candidates; 10000 is just a starting bound.
                Dim closestDistance As Double = 10000
                For Each candidate In candidates
                    If candidate.Position.DistanceTo(hulk.Position) < closestDistance Then
                        closestDistance = candidate.Position.DistanceTo(hulk.Position)
                        weaponEntity = candidate
                    End If
                Next
                ' Finding a weapon resets ai_iWntChargeCount, so ai_iWntChargeCount >= 3 has to build up again before the next
                ' search.
                If Exists(weaponEntity) Then ai_iWntChargeCount = 0
            End If

            ' gh counts only the moments the ped target enters ragdoll, since gi blocks repeat
            ' counts while it stays down. gh wraps to 0 after passing 5, so it runs 0 to 5 and gh
            ' > 4 holds on the fifth knockdown.
            If isPed(ai_targetEntity) Then
                If DirectCast(ai_targetEntity, Ped).IsRagdoll Then
                    If Not gi Then gh += 1
                    gi = True
                Else
                    gi = False
                End If
                If gh > 5 Then gh = 0
            Else
                gi = False
                gh = 0
            End If

            '--------------------attack--------------------

            If Exists(weaponEntity) AndAlso (outOfReach OrElse gh > 4 OrElse hulk.IsRagdoll OrElse Now.Subtract(fy).TotalMilliseconds > B9AAA) Then

                If Not Exists(baseball) AndAlso Not isLifting() Then

                    ' The chosen weapon must be visible, unattached, slower than 10 and in sight.
                    If Exists(weaponEntity) AndAlso weaponEntity.IsVisible AndAlso Not weaponEntity.IsAttached AndAlso weaponEntity.Velocity.Length < 10 AndAlso
                       Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, weaponEntity) Then setPickupTarget(weaponEntity, False)

                    ' If no pickup is pending, the search widens to vehicles within 4× the radius,
                    ' then peds within 5×. Any nearVehicle or nearPed found earlier is reused
                    ' instead of searched again.
                    If Not ai_bPickupEntTarget Then
                        If Not Exists(nearVehicle) Then nearVehicle = getClosestVehicle(hulk, hulk.Position, ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange * 4)
                        If Exists(nearVehicle) AndAlso nearVehicle.IsVisible AndAlso Not nearVehicle.IsAttached AndAlso nearVehicle.Speed < 10 AndAlso
                           Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, nearVehicle) Then
                            setPickupTarget(nearVehicle, False)
                        Else
                            If Not Exists(nearPed) Then nearPed = getClosestPed(hulk, hulk.Position, ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange * 5)

                            ' A ped pickup cannot be Hulk, the target or a handle in gj, and must
                            ' be alive and in sight.
                            If Exists(nearPed) AndAlso nearPed.Handle <> hulk.Handle AndAlso nearPed.IsVisible AndAlso Not nearPed.IsAttached AndAlso nearPed.IsAlive AndAlso Not gj.Contains(nearPed.Handle) AndAlso
                               nearPed.Handle <> ai_targetEntity.Handle AndAlso Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, nearPed) Then
                                setPickupTarget(nearPed, False)
                            End If
                        End If
                    End If
                End If

                ' As a last resort, an intact lamp pole within 2.5× the radius is chosen. This
                ' only happens when no pickup is pending, no baseball has been held for 25 s, and
                ' he is not lifting.
                If Not ai_bPickupEntTarget AndAlso Now.Subtract(fu).TotalSeconds > 25 AndAlso Not Exists(baseball) AndAlso Not isLifting() Then
                    '----------------find weapon-----------------
                    Dim foundWeapon = findLampPole(ai_targetEntity.Position.DistanceTo(hulk.Position) * weaponRange * 2.5)
                    If Exists(foundWeapon) AndAlso isIntact(foundWeapon) Then setPickupTarget(foundWeapon, False)
                End If
            End If
        End Sub

    End Class
End Class
