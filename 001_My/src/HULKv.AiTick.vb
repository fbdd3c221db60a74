' Drives the computer-controlled Hulk on each tick. aiTick returns at once when the player
' controls the hulk. Otherwise it advances a wrapping counter, checks the pickup target and
' whether the hulk is stuck, then either finishes a charged thunder clap or, at most every 250 ms,
' reapplies ped flags and picks a target. The player becomes the target when near or when they
' damaged the hulk; after repeated charge attempts, a nearby ped that hurt the hulk can take over
' as target. Then engageTarget, approachPickupTarget or findTarget runs, and any exception there
' clears all targeting state. Shared lists keep short-lived ignores across all instances, and
' drawDebugInfo shows that state on screen.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Drawing

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk
        ''' <summary>
        ''' checkStuck runs its test only on ticks where this value is an exact multiple of 200.
        ''' </summary>
        Private tickSinceLastJump As Double
        ''' <summary>
        ''' Handles of pickup targets the hulk gave up on; setPickupTarget refuses them until
        ''' checkPickupTarget clears the list.
        ''' </summary>
        Private listHandlesIgnore As New List(Of Integer)
        Private ai_targetEntity As Entity
        Private ai_enemyBlip As Blip
        ''' <summary>
        ''' Time of the last throttled refresh in aiTick; the flag and targeting block runs only
        ''' after more than 250 ms have passed since this.
        ''' </summary>
        Private listLHandler_tickLastChrTasksUpdate As Date
        Private ai_bPickupEntTarget As Boolean
        ''' <summary>
        ''' Set when a pickup target is accepted; checkPickupTarget drops the target once more than
        ''' 10 seconds have passed since then.
        ''' </summary>
        Private ai_tickLastPostion As Date
        Private ai_pickupEntTarget As Entity
        Private ai_eChargeEntTarget As THitTargetType
        ''' <summary>
        ''' Reset to 0 whenever targeting restarts; once it exceeds 2 while a non-player is
        ''' targeted, aiTick scans nearby peds for a new target.
        ''' </summary>
        Private ai_iWntChargeCount As Integer
        Private ai_bJumpAttack As Boolean
        Private ai_bChargeAttack As Boolean
        ''' <summary>
        ''' Counts ragdoll onsets, meaning ticks where the hulk turns ragdoll after not being
        ''' ragdoll; the fifth one triggers the escape jump.
        ''' </summary>
        Private ai_iTickHulkGotTooRagdollTime As Integer
        Private ai_bWasRagdollLastTick As Boolean
        ''' <summary>
        ''' Last time checkStuck saw the hulk move away from the smoothed position; the stuck reset
        ''' fires when this is more than 10 seconds old.
        ''' </summary>
        Private timer_ai_bWasThrownBy_positionChanged As Date = Now
        ''' <summary>
        ''' Smoothed hulk position. Each aiTick moves it a quarter of the way toward the hulk, so it
        ''' lags behind while the hulk moves and catches up when it stops.
        ''' </summary>
        Private ai_bWasThrownBy_startPos As Vector3
        Private ai_bChargingThunderClap As Boolean
        ''' <summary>
        ''' The charge lasts until more than this many milliseconds have passed since
        ''' ai_tickLastThunderClapTry.
        ''' </summary>
        Private ai_iHulkThunderClapMinTime As Integer
        Private ai_tickLastThunderClapTry As Date
        Private iCounter As Integer
        ''' <summary>
        ''' Time of the last accepted pickup target; setPickupTarget without its flag refuses new
        ''' targets for 10 seconds afterwards unless the attack target is out of reach.
        ''' </summary>
        Private timerLastPosition As Date
        Private meleeAttack_attackInProgress As Boolean

        Private timerWait As Date

        ''' <summary>
        ''' -1 means no lift is in progress; aiTick skips all decision making unless this is -1 and
        ''' bPickingUpEntStep is 0.
        ''' </summary>
        Private liftEntStep As Short = -1
        Private bPickingUpEntStep As Short
        Private thrownEntInProgress As Boolean
        Private liftEntBone As Integer
        Private ai_bJumpInpPogress As Boolean
        Private bJumpInProgress As Boolean

        ''' <summary>
        ''' Shared fields are common to every THulk instance.
        ''' </summary>
        Shared ai_bCustomSenses As Boolean = False
        ''' <summary>
        ''' Entries expire after 4 seconds; isHandleDeferredIgnored removes them as it scans.
        ''' </summary>
        Shared listDeferredHandlesIgnore As New List(Of TIgnoredEntity)
        Shared timerIgnoreExplosions As Date = Now
        Shared listPeds As New List(Of siPedInfo)
        Shared listIgnoredHandles As New List(Of Integer)
        Shared listBullets As New List(Of siBullet)
        Shared listThrownEnts As New List(Of siThrownEnt)
        Shared listShockwaves As New List(Of siShockwave)
        Shared listImpacts As New List(Of siImpact)

        Class siPedInfo
        End Class
        Class siBullet
        End Class
        Class siThrownEnt
        End Class
        Class siShockwave
        End Class
        Class siImpact
        End Class

        ''' <summary>
        ''' Walks the list backwards so that RemoveAt does not skip the next entry. Entries older
        ''' than 4 seconds are removed whether or not they match; any other entry with the same
        ''' handle makes the result True. So an entry 5 seconds old is removed and does not cause an
        ''' ignore. The Boolean comes back boxed as Object and callers negate it.
        ''' </summary>
        Private Shared Function isHandleDeferredIgnored(ByVal handle As Integer) As Object
            Dim bIgnore As Boolean = False

            For i As Integer = listDeferredHandlesIgnore.Count - 1 To 0 Step -1
                If Now.Subtract(listDeferredHandlesIgnore(i).timerIgnore).TotalSeconds > 4 Then
                    listDeferredHandlesIgnore.RemoveAt(i)
                ElseIf listDeferredHandlesIgnore(i).iHandle = handle Then
                    bIgnore = True
                End If
            Next

            Return bIgnore
        End Function

        ''' <summary>
        ''' Called by checkStuck with the target it abandons.
        ''' </summary>
        Private Sub addDeferredIgnore(ByVal handle As Integer)
            Dim s As New TIgnoredEntity(handle)
        End Sub

        ''' <summary>
        ''' Builds a new debug menu on every call and shows and ticks it at once. It then draws a
        ''' red line to the attack target and a blue line to the pickup target, each labelled at the
        ''' midpoint between the hulk and the target.
        ''' </summary>
        Private Sub drawDebugInfo()
            Dim m As New TMenu("Hulk enemy debug")
            m.addItem(
                "", "baseball ", THelper.Exists(baseball), -1)
            m.addItem(
                "", "ai_chargeAttack ", ai_bChargeAttack, -1)
            m.addItem(
                "", "thrownEntInProgress ", thrownEntInProgress, -1)
            m.addItem(
                "", "bPickingUpEntStep ", CInt(bPickingUpEntStep), -1)
            m.addItem(
                "", "liftEntStep ", CInt(liftEntStep), -1)
            m.addItem(
                "", "ai_bChargingThunderClap ", ai_bChargingThunderClap, -1)
            m.addItem(
                "", "ai_pickup_in_progress ", ai_bPickupEntTarget, -1)
            m.addItem(
                "", "dead?  ", hulk.IsDead, -1)
            m.addItem(
                "", "life:  ", hulk.Health, -1)
            m.addItem(
                "", "max life:  ", hulk.MaxHealth, -1)
            m.addItem(
                "", "player target:  ", THelper.Exists(ai_targetEntity) AndAlso ai_targetEntity.Handle = Game.Player.Character.Handle, -1)
            m.addItem(
                "", "timerIgnoreExplosions TotalMilliseconds ", Now.Subtract(timerIgnoreExplosions).TotalMilliseconds, -1)

            m.addItem(
                "", "alive ", alive, -1)

            m.addItem(
                "", "isGettingUp ", isGettingUp, -1)

            m.addItem(
                "", "isGettingIntoVeh ", isGettingIntoVeh, -1)
            m.addItem(
                "", "isRagdoll ", isRagdoll, -1)
            m.addItem(
                "", "THelper.Exists(currentVeh) ", THelper.Exists(currentVeh), -1)
            m.addItem(
                "", "bShoutInprogress ", meleeAttack_attackInProgress, -1)
            m.addItem(
                "", "meleeAttackInProgres ", isPerformingMeleeMove(), -1)
            m.addItem(
                "", "ai_jumpAttack ", ai_bJumpAttack, -1)

            m.addItem(
                "", "timerWai TotalMilliseconds ", Now.Subtract(timerWait).TotalMilliseconds, -1)
            m.addItem(
                "", "bRestoreAfterLand ", ai_bJumpInpPogress, -1)

            m.addItem(
                "", "bJumpInPogress ", bJumpInProgress, -1)
            m.showMenu()
            m.menuTick()


            Dim score As Vector3
            Dim screenScorepos As Vector2
            If THelper.Exists(ai_targetEntity) Then
                Dim targetPos As Vector3 = ai_targetEntity.Position
                Dim vehPos As Vector3 = hulk.Position
                ' Midpoint as hulk position plus half the distance along the unit direction; with
                ' a target 10 m away the label sits 5 m from the hulk.
                score = hulk.Position + (Vector3.Normalize(ai_targetEntity.Position - hulk.Position) * targetPos.DistanceTo(vehPos) * 0.5F)

                'first make a beam
                Native.Function.Call(Hash.DRAW_LINE, targetPos.X, targetPos.Y, targetPos.Z, vehPos.X, vehPos.Y, vehPos.Z,
                                     200, 0, 0, 255)
                screenScorepos = THelper.Convert3dTo2d(score)
                TMenu.drawText("AI_Target", screenScorepos.X, screenScorepos.Y, Color.Empty, False, True, 0.3, 0)
            End If

            If THelper.Exists(ai_pickupEntTarget) Then
                Dim targetPos As Vector3 = ai_pickupEntTarget.Position
                Dim vehPos As Vector3 = hulk.Position
                score = hulk.Position + (Vector3.Normalize(ai_pickupEntTarget.Position - hulk.Position) * targetPos.DistanceTo(vehPos) * 0.5F)

                'first make a beam
                Native.Function.Call(Hash.DRAW_LINE, targetPos.X, targetPos.Y, targetPos.Z, vehPos.X, vehPos.Y, vehPos.Z,
                                     0, 50, 255, 255)
                screenScorepos = THelper.Convert3dTo2d(score)
                TMenu.drawText("AI_Pickup_Target", screenScorepos.X, screenScorepos.Y, Color.Empty, False, True, 0.3, 0)
            End If
        End Sub

        ''' <summary>
        ''' Resets the hulk when it has hardly moved for more than 10 seconds. It drops carried
        ''' objects, detaches and unfreezes the hulk, clears its tasks and target, then jumps to a
        ''' random spot.
        ''' </summary>
        Private Sub checkStuck()

            Dim timeDifference As TimeSpan
            If tickSinceLastJump Mod 200 = 0 Then




                ' Since the smoothed position trails the hulk, a horizontal gap under 0.1 m means
                ' the hulk has barely moved for several ticks. A hulk moving 1 m each tick never
                ' lets the gap fall below 1 m.
                If THelper.getDistance2D(ai_bWasThrownBy_startPos, hulk.Position) < 0.1 Then
                    timeDifference = Now.Subtract(timer_ai_bWasThrownBy_positionChanged)

                    If timeDifference.TotalMilliseconds > 10000 Then
                        timer_ai_bWasThrownBy_positionChanged = Now
                        ' Each drop step sits in its own Try so that a failure in one still lets
                        ' the rest of the reset run.
                        Try
                            discardBaseball()
                        Catch ex As Exception
                        End Try

                        Try
                            leaveLiftedEntity()
                        Catch ex As Exception
                        End Try
                        hulk.Detach()
                        THelper.setCollision(hulk, True, True)
                        hulk.FreezePosition = False

                        hulk.Task.ClearAllImmediately()

                        ' An airborne hulk is placed 2 m above the ground found 2 m in front of
                        ' it, probing from 50 m up, and then pushed down.
                        If THelper.isEntInAir(hulk) Then
                            hulk.Position = THelper.getGroundPos(hulk.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F) + Vector3.WorldUp * 50) + (Vector3.WorldUp * 2)
                            hulk.ApplyForce(Vector3.WorldDown * 2.0F)
                        End If

                        If THelper.Exists(ai_targetEntity) Then
                            addDeferredIgnore(ai_targetEntity.Handle)
                        End If

                        ai_targetEntity = Nothing
                        ai_bPickupEntTarget = False
                        ai_pickupEntTarget = Nothing
                        ai_iWntChargeCount = 0
                        ai_bJumpAttack = False

                        If THelper.blipExists(ai_enemyBlip) Then
                            ai_enemyBlip.Remove()
                        End If
                        ' Jump target is a random point within 35 m, raised 50 m.
                        jump(hulk.Position.Around(35.0F) + Vector3.WorldUp * 50, Nothing, False)
                    End If
                Else
                    ' The hulk moved, so the 10-second stuck window restarts from now.
                    timer_ai_bWasThrownBy_positionChanged = Now

                End If

            End If
        End Sub

        ''' <summary>
        ''' Drops the pickup target when it no longer exists, has been pursued for more than 10
        ''' seconds, or is more than 3 m away in 3D while within 2 m horizontally. The last case
        ''' means it is mostly above or below the hulk, for example after being lifted away. Dropped
        ''' targets go into listHandlesIgnore.
        ''' </summary>
        Private Sub checkPickupTarget()
            ' iCounter steps by mInterval and wraps at 20000, so the list clears only when the
            ' counter lands exactly on 0 or 15000.
            If listHandlesIgnore.Count > 0 AndAlso iCounter Mod 15000 = 0 Then
                listHandlesIgnore.Clear()
            End If
            If ai_bPickupEntTarget Then

                If THelper.Exists(ai_pickupEntTarget) Then
                    Dim checkDisp As Vector3 = ai_pickupEntTarget.Position

                    ' Despite the names, zDifference holds the full 3D distance and xDifference
                    ' the horizontal distance.
                    Dim zDifference As Double = checkDisp.DistanceTo(hulk.Position)
                    Dim xDifference As Double = THelper.getDistance2D(ai_pickupEntTarget.Position, hulk.Position)

                    'dont let him pick up objects far away, basically if player grabs it and throws it away
                    If ((Now.Subtract(ai_tickLastPostion).TotalSeconds > 10) OrElse ((zDifference > 3) AndAlso (xDifference < 2))) Then
                        If THelper.Exists(ai_pickupEntTarget) Then
                            listHandlesIgnore.Add(ai_pickupEntTarget.Handle)
                        End If


                        ai_bPickupEntTarget = False
                        ai_pickupEntTarget = Nothing
                    End If
                Else
                    ai_bPickupEntTarget = False
                    ai_pickupEntTarget = Nothing
                End If
            End If

        End Sub

        ''' <summary>
        ''' v is True when the attack target looks out of reach on foot. That means it is in the
        ''' air, more than 3 m above the ground 2 m in front of it, or within 5 m horizontally but
        ''' more than 1 m off in height. For example, a target 4 m away and 2 m higher gives True.
        ''' When v is set, models in listIgnoredPickupModels are refused.
        ''' </summary>
        Private Function setPickupTarget(ByVal ent As Entity, Optional b As Boolean = False) As Boolean

            Dim v As Boolean = THelper.Exists(ai_targetEntity) AndAlso (ai_targetEntity.IsInAir OrElse ai_targetEntity.Position.Z - THelper.getGroundPos(ai_targetEntity.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F)).Z > 3.0F OrElse (THelper.getDistance2D(ai_targetEntity.Position, hulk.Position) < 5 AndAlso System.Math.Abs(ai_targetEntity.Position.Z - hulk.Position.Z) > 1.0F))
            If v AndAlso HULKv.listIgnoredPickupModels.Contains(ent.Model.Hash) Then
                Return False
            End If

            ' Passing True for b skips the 10-second cooldown between pickup targets.
            If b = False Then
                If Now.Subtract(timerLastPosition).TotalMilliseconds < 10000 AndAlso Not v Then
                    Return False
                End If
            End If

            ' Accepts only an existing entity that is not in the ignore list and for which this
            ' native returns the same value as for the hulk.
            If THelper.Exists(ent) AndAlso listHandlesIgnore.Contains(ent.Handle) = False AndAlso Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), ent) = Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), hulk) Then
                ai_bPickupEntTarget = True
                ai_pickupEntTarget = ent
                ai_tickLastPostion = Now

                ' The entity kind decides which charge type is recorded for the pickup.
                If THelper.isVehicle(ent) Then
                    ai_eChargeEntTarget = THitTargetType.veh
                ElseIf THelper.isPed(ent) Then
                    ai_eChargeEntTarget = THitTargetType.ped
                Else
                    ai_eChargeEntTarget = THitTargetType.prop
                End If

                ai_iWntChargeCount = 0
                timerLastPosition = Now
                Return True
            Else
                Return False
            End If
        End Function


        Private Sub aiTick()
            If bPlayer Then Return

            ' Counter of elapsed milliseconds that wraps to 0 at 20000; checkPickupTarget uses it
            ' to time clearing the ignore list.
            iCounter = iCounter + HULKv.mInterval
            If iCounter >= 20000 Then iCounter = 0

            checkPickupTarget()

            checkStuck()

            ' Smoothing runs after checkStuck, so the stuck test compares the hulk with last
            ' tick's smoothed position.
            ai_bWasThrownBy_startPos = ai_bWasThrownBy_startPos + (hulk.Position - ai_bWasThrownBy_startPos) * 0.25F

            If bPickingUpEntStep <> 0 OrElse liftEntStep <> -1 Then Return '//only do other tasks if not carrying ent in some way
            ' While charging a thunder clap, ragdolling cancels the charge and stops its
            ' animation. Otherwise the clap fires once the minimum charge time has passed.
            If ai_bChargingThunderClap Then

                If hulk.IsRagdoll Then
                    ai_bChargingThunderClap = False
                    liftEntBone = -1
                    THelper.anim_stopPedAnim(hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 2)
                Else
                    If Now.Subtract(ai_tickLastThunderClapTry).TotalMilliseconds > ai_iHulkThunderClapMinTime Then
                        ai_bChargingThunderClap = False


                        performThunderClap(ai_tickLastThunderClapTry)
                    End If

                End If

            Else

                Try
                    ' Counts only transitions into ragdoll. On the fifth, the hulk is protected
                    ' from ragdoll for 5000 ms and jumps toward a random point within 150 m with
                    ' an upward push. The Return skips the rest of this tick.
                    If hulk.IsRagdoll AndAlso ai_bWasRagdollLastTick = False Then
                        ai_iTickHulkGotTooRagdollTime = ai_iTickHulkGotTooRagdollTime + 1
                        If ai_iTickHulkGotTooRagdollTime >= 5 Then
                            ai_iTickHulkGotTooRagdollTime = 0
                            THelper.avoidRagdoll(hulk, 5000, False)
                            hulk.CanRagdoll = False
                            jump(hulk.Position.Around(150.0F), Nothing, True)
                            hulk.ApplyForce(Vector3.WorldUp * 35.0F)
                            Return
                        End If
                    End If

                    ai_bWasRagdollLastTick = hulk.IsRagdoll

                    ' A ragdolled hulk gives up its pickup target.
                    If hulk.IsRagdoll Then
                        ai_bPickupEntTarget = False
                        ai_pickupEntTarget = Nothing
                    End If
                    Dim timeDifference As TimeSpan = Now.Subtract(listLHandler_tickLastChrTasksUpdate)


                    ' Throttled so that proofs and ped flags are reapplied, and targeting decided,
                    ' at most four times a second.
                    If timeDifference.TotalMilliseconds > 250 Then
                        '//prevent being ragdolled too often
                        listLHandler_tickLastChrTasksUpdate = Now()


                        THelper.disablePedAmbAnims(hulk)
                        THelper.setEntityProofs(hulk, False, True, True, True, True, False, False, False)

                        Native.Function.Call(Hash.SET_PED_SUFFERS_CRITICAL_HITS, hulk, False)

                        Native.Function.Call(Hash.SET_PED_CAN_EVASIVE_DIVE, hulk, False)

                        Native.Function.Call(Hash.SET_PED_RAGDOLL_ON_COLLISION, hulk, False)

                        Native.Function.Call(Hash.SET_PED_DIES_IN_WATER, hulk, False)
                        Native.Function.Call(Hash.SET_PED_DIES_INSTANTLY_IN_WATER, hulk, False)


                        Native.Function.Call(Hash.SET_PED_DIES_WHEN_INJURED, hulk, False)
                        Native.Function.Call(CType(&H7FB17BA2E7DECA5BUL, Hash), hulk, False)
                        Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL_FROM_PLAYER_IMPACT, hulk, False)

                        ' Switches to the player when the player is not already the target and has
                        ' damaged the hulk or is within 15 m. The player must not be
                        ' deferred-ignored and must give the same native value as the hulk. The
                        ' hulk's last damage entity is cleared when switching.
                        If Not ((THelper.Exists(ai_targetEntity)) AndAlso (ai_targetEntity.Handle = Game.Player.Character.Handle)) Then
                            If hulk.HasBeenDamagedBy(Game.Player.Character) OrElse Game.Player.Character.Position.DistanceTo(hulk.Position) < 15.0F Then

                                If (Not isHandleDeferredIgnored(Game.Player.Character.Handle)) AndAlso CInt(Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), Game.Player.Character)) = CInt(Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), hulk)) Then
                                    Native.Function.Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, hulk)
                                    ai_targetEntity = Game.Player.Character
                                    ' Any existing enemy blip is removed when the target changes.
                                    If THelper.blipExists(ai_enemyBlip) Then
                                        ai_enemyBlip.Remove()
                                    End If
                                End If
                            End If
                        End If


                        If THelper.Exists(ai_targetEntity) Then


                            ' Both exceptions are caught below, which clears targeting so that the
                            ' next refresh searches again.
                            If (THelper.isPed(ai_targetEntity) AndAlso ai_targetEntity.IsDead) OrElse ((THelper.isVehicle(ai_targetEntity)) AndAlso CType(ai_targetEntity, Vehicle).PetrolTankHealth <= 0) Then
                                Throw New Exception("target dead")
                            End If
                            ' A non-player target is dropped when it moves faster than 20 or is
                            ' more than 115 m away.
                            If ai_targetEntity.Handle = Game.Player.Character.Handle = False AndAlso (ai_targetEntity.Velocity.Length() > 20.0F OrElse ai_targetEntity.Position.DistanceTo(hulk.Position) > 115.0F) Then
                                Throw New Exception("target gone")
                            End If

                            ' After more than two charge attempts at a non-player, the hulk
                            ' switches to the first ped within 45 m that meets every condition.
                            ' The ped must have damaged the hulk, be alive, visible and
                            ' unattached, move slower than 25, not be deferred-ignored, be in line
                            ' of sight, share the hulk's native value, and be human or on the
                            ' ground. The per-ped Try lets one failing ped not stop the scan.
                            If ai_iWntChargeCount > 2 AndAlso ai_targetEntity.Handle <> Game.Player.Character.Handle Then
                                Dim entList As Ped() = World.GetNearbyPeds(hulk, 45.0F)
                                For i As Integer = 0 To entList.Length - 1
                                    Dim nearPed As Ped = entList(i)
                                    Try
                                        If THelper.Exists(nearPed) AndAlso nearPed.IsAlive AndAlso nearPed.IsVisible AndAlso (Not nearPed.IsAttached()) AndAlso (nearPed.Velocity.Length() < 25.0F AndAlso hulk.HasBeenDamagedBy(nearPed)) AndAlso CBool(Not isHandleDeferredIgnored(nearPed.Handle)) AndAlso CBool(Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, hulk, nearPed)) AndAlso CInt(Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), nearPed)) = CInt(Native.Function.Call(Of Integer)(CType(&H47C2A06D4F5F424BUL, Hash), hulk)) AndAlso (nearPed.IsHuman OrElse Not THelper.isEntInAir(nearPed)) Then
                                            ai_targetEntity = nearPed

                                            If THelper.blipExists(ai_enemyBlip) Then
                                                ai_enemyBlip.Remove()
                                            End If
                                            Exit For
                                        End If
                                    Catch z As Exception

                                    End Try
                                Next
                            End If

                            ' With a target set, either fights it or goes after the chosen pickup
                            ' object first.
                            If ai_bPickupEntTarget = False Then
                                engageTarget()
                            Else
                                approachPickupTarget()
                            End If


                        Else
                            ' With no target, the hulk searches for one.
                            findTarget()
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure in the targeting block, including the deliberate target dead or
                    ' target gone throws, clears target, pickup and charge state and removes the
                    ' enemy blip.
                    ai_targetEntity = Nothing
                    ai_bPickupEntTarget = False
                    ai_pickupEntTarget = Nothing
                    ai_iWntChargeCount = 0
                    ai_bJumpAttack = False
                    If THelper.blipExists(ai_enemyBlip) Then
                        ai_enemyBlip.Remove()
                    End If
                End Try
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Model hashes that setPickupTarget refuses while the attack target is out of reach; shared on
    ''' the outer class.
    ''' </summary>
    Shared listIgnoredPickupModels As New List(Of Integer)

End Class
