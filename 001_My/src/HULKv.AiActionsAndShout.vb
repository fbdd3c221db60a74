' Drives a game hulk character controlled by AI: approaching and picking up an entity, timed melee
' attacks, a shout with held animation and sound, custom prop visibility, respawn after death, and
' sending military vehicles against it. approachPickupTarget calls aiAttackTarget when the target
' is close, and aiAttackTarget can hand ai_targetEntity back to setPickupTarget to start a new
' approach. These two share ai_iWntChargeCount, and aiAttackTarget also reads the fx, fv and fw
' window that a lift sets. shout only starts the animation and sets meleeAttack_attackInProgress
' and gr, so shoutTick must be called repeatedly afterwards to time the sound, facial animation
' and slowed playback from gm.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        ''' <summary>
        ''' Returns at once unless a pickup is pending. Otherwise it may attack a target within 4,
        ''' then drops the pickup, walks toward it, or, once it is counted as reached, lifts, equips
        ''' or deletes it. Reaching it clears ai_bPickupEntTarget, so later calls return at the
        ''' first check.
        ''' </summary>
        Private Sub approachPickupTarget()
            ' destination is never assigned here; tryJumpTo receives it together with
            ' ai_pickupEntTarget.
            Dim destination As New Vector3

            If ai_bPickupEntTarget = False Then
                Return
            End If

            fy = Now

            ' The attack is skipped while liftEntStep is anything but -1. Example: target 3.5 away
            ' and canAct true calls aiAttackTarget, which still applies its own 1000 ms cooldown.
            If THelper.Exists(ai_targetEntity) AndAlso liftEntStep = -1 Then
                Dim targetPos = ai_targetEntity.Position
                Dim targetDist = targetPos.DistanceTo(hulk.Position)
                If targetDist < 4 AndAlso canAct() Then
                    aiAttackTarget()
                End If
            End If

            ' Drops the pickup when the target is gone, the hulk is ragdolling or the target moves
            ' faster than 15. Resetting ai_iWntChargeCount restarts the baseball and setPickupTarget hit
            ' count in aiAttackTarget.
            If Not THelper.Exists(ai_pickupEntTarget) OrElse hulk.IsRagdoll OrElse ai_pickupEntTarget.Velocity.Length > 15.0F Then
                ai_bPickupEntTarget = False
                ai_pickupEntTarget = Nothing
                ai_iWntChargeCount = 0
                Return
            End If

            Dim pickupPos = ai_pickupEntTarget.Position
            Dim pickupDist As Double = pickupPos.DistanceTo(hulk.Position)

            ' Example: an entity 6 away that is ahead of the hulk or touching it has pickupDist
            ' set to 2, which fails the > 2 test below and goes straight to the pickup branch.
            If pickupDist > 2 AndAlso (isEntityAhead(ai_pickupEntTarget) OrElse ai_pickupEntTarget.IsTouching(hulk) OrElse hulk.IsTouching(ai_pickupEntTarget)) Then
                pickupDist = 2.0
            End If

            If pickupDist > 2 Then
                ' If any of these conditions fails, no movement task is issued on this call and hb
                ' is set False.
                If canAct() AndAlso inAir = False AndAlso jo = False AndAlso ij = -1 AndAlso hm = False AndAlso isPerformingMeleeMove() = False AndAlso thrownEntInProgress = False Then
                    Dim direction = Vector3.Normalize(hulk.Position - ai_pickupEntTarget.Position)

                    ' The go-to task is reissued only after 200 ms without an animation play, and
                    ' only when the entity has moved more than 2 from BBAAA, its position when the
                    ' task was last issued, or forward speed is under 0.5. Without this, the task
                    ' would restart on every call.
                    If THelper.timeSinceLastAnimPlay() > 200 AndAlso (BBAAA.DistanceTo(ai_pickupEntTarget.Position) > 2.0F OrElse forwardVel.Length < 0.5) Then
                        hulk.AlwaysKeepTask = True
                        Native.Function.Call(Hash.TASK_GO_TO_ENTITY, hulk, ai_pickupEntTarget, -1, 0.5, 100.0, 0, 1)
                        BBAAA = ai_pickupEntTarget.Position
                    End If

                    ' fo is refreshed on every tick with a forward speed of at least 1. Below that
                    ' speed, tryJumpTo is called only after 3000 ms without such a refresh.
                    If forwardVel.Length < 1.0F Then
                        Dim nowTime = Now
                        Dim stuckTime = nowTime.Subtract(fo)

                        If stuckTime.TotalMilliseconds > CDbl(3000) Then
                            fo = Now
                            tryJumpTo(destination, ai_pickupEntTarget, False)
                        End If
                    Else
                        fo = Now

                        ' A target more than 50 away also calls tryJumpTo, even while the hulk is
                        ' moving.
                        If ai_pickupEntTarget.Position.DistanceTo(hulk.Position) > 50 Then
                            tryJumpTo(destination, ai_pickupEntTarget, False)
                        End If
                    End If

                    ' pickupDist is already above 2 in this branch, so hb always becomes True
                    ' here.
                    hb = pickupDist > 2
                Else
                    hb = False
                End If
            Else
                hb = False
                fo = Now
                ai_bPickupEntTarget = False
                ' mRandom.Next excludes its upper bound, so B9AAA gets a value from 35000 to
                ' 54999.
                B9AAA = mRandom.Next(35000, 55000)
                CBAA1 = Now

                ' A lamp pole is deleted rather than lifted, unless equipBaseball accepts it.
                If ai_eChargeEntTarget = THitTargetType.lampPole Then
                    If Not equipBaseball(ai_pickupEntTarget) Then
                        ai_pickupEntTarget.Delete()
                    End If
                ElseIf ai_eChargeEntTarget = THitTargetType.veh OrElse ai_eChargeEntTarget = THitTargetType.ped OrElse ai_eChargeEntTarget = THitTargetType.prop Then
                    liftEntity(ai_pickupEntTarget)
                    ' Sets a 2000 ms window after the lift, which aiAttackTarget uses through fx.
                    fv = Now
                    fw = 2000
                    fx = True
                End If

                ' Cleared for every target type, so an entity of a type matched by neither branch
                ' is simply dropped.
                ai_pickupEntTarget = Nothing
            End If
        End Sub

        ''' <summary>
        ''' maxDist is the search radius handed to getClosestProp around the hulk. Returns Nothing
        ''' when no model in lampPoleHashList has a prop in range.
        ''' </summary>
        Private Function findLampPole(ByVal maxDist As Double) As Prop
            Dim hulkPos = hulk.Position

            ' Returns the first prop found for the first model in lampPoleHashList that has one, not the
            ' nearest prop across all models.
            For Each propModel In lampPoleHashList
                Dim closestProp = THelper.getClosestProp(propModel, hulkPos, maxDist, False)

                If THelper.Exists(closestProp) Then
                    Dim screenPos = THelper.Convert3dTo2d(closestProp.Position)
                    Return closestProp
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Does at most one melee attack per call. It is blocked while a thunder clap is charging,
        ''' during the post-lift window, within 1000 ms of the last attempt, and during a pickup or
        ''' lift step. Each attack increments ai_iWntChargeCount, and that count decides baseball
        ''' jump attacks, discarding the baseball, or making the target a new pickup.
        ''' </summary>
        Private Sub aiAttackTarget()
            If ai_bChargingThunderClap Then
                Return
            End If

            ' While fx is set, a call only recomputes fx and returns. Example: lift at t=0 with
            ' fw=2000 and target 20 away: at t=1500 fx stays True with no attack; at t=2100 fx
            ' turns False and the next call can attack. A target within 15 ends the window at
            ' once.
            If fx Then
                fx = ai_targetEntity.Position.DistanceTo(hulk.Position) > 15.0F AndAlso Now.Subtract(fv).TotalMilliseconds < fw
                Return
            End If

            Dim nowTime = Now
            Dim sinceLastHit = nowTime.Subtract(fn)

            ' Example: last attempt at 0 ms; a call at 900 ms returns, while one at 1001 ms
            ' proceeds.
            If sinceLastHit.TotalMilliseconds <= CDbl(1000) Then
                Return
            End If

            ' The cooldown is taken before the bPickingUpEntStep and liftEntStep check, so a blocked attempt still costs
            ' the 1000 ms.
            fn = Now

            If bPickingUpEntStep <> 0 OrElse liftEntStep <> -1 Then
                Return
            End If

            Dim attackedHeli = False

            ' While lifting, the first helicopter with a driver within 150, other than the lifted
            ' entity, is attacked instead of ai_targetEntity. Errors on one vehicle skip only that vehicle.
            If isLifting() Then
                Dim nearbyVehicles = GTA.World.GetNearbyVehicles(hulk.Position, 150.0F)

                For i = 0 To nearbyVehicles.Length - 1
                    Dim nearVehicle As Vehicle = nearbyVehicles(i)

                    Try
                        ' Vehicles are compared by Handle, so the lifted vehicle itself is never
                        ' picked as the helicopter target.
                        If THelper.Exists(nearVehicle) AndAlso nearVehicle.Handle <> entLifted.Handle AndAlso (nearVehicle.Model.IsHelicopter AndAlso THelper.Exists(nearVehicle.GetPedOnSeat(VehicleSeat.Driver))) Then
                            attackedHeli = True
                            meleeAttack(nearVehicle, 1.0, False)
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If

            ' Without a helicopter hit, the attack goes to ai_targetEntity, even while lifting.
            If attackedHeli = False Then
                meleeAttack(ai_targetEntity, 1.0, False)
            End If

            'the one holding a baseball throws it at the target from time to time
            ai_iWntChargeCount = ai_iWntChargeCount + 1

            If THelper.Exists(baseball) Then
                ' Every 4th counted hit with a baseball (ai_iWntChargeCount = 4, 8, 12...) sets ai_bJumpAttack and aims at a
                ' point 15 above the target.
                If (ai_iWntChargeCount Mod 4) = 0 Then
                    ai_bJumpAttack = True
                    ft = ai_targetEntity.Position + Vector3.WorldUp * 15.0F
                ElseIf Not ai_bJumpAttack AndAlso ai_iWntChargeCount > 10 Then
                    ' Reached only when the count is not a multiple of 4, no jump attack is
                    ' pending and the count is above 10. Example: count 11 with ai_bJumpAttack
                    ' False resets to 0, stamps fu and drops the baseball; 9 and 10 do nothing and
                    ' 12 takes the jump branch.
                    ai_iWntChargeCount = 0
                    fu = Now
                    discardBaseball()
                End If
            ElseIf Not isLifting() AndAlso ai_iWntChargeCount > 16 Then
                ' With no baseball and not lifting, a count of 17 resets it and turns
                ' ai_targetEntity into the pickup target. While lifting, the count keeps rising
                ' without a reset.
                ai_iWntChargeCount = 0
                setPickupTarget(ai_targetEntity, True)
            End If
        End Sub

        ''' <summary>
        ''' Clearing bUsingCustomModelProps makes the next customModelPropTick show the ped itself
        ''' again. Items are deleted from last to first, and the list is then emptied.
        ''' </summary>
        Public Sub removeProps()
            bUsingCustomModelProps = False

            For i As Short = CShort(gk.Count - 1) To 0 Step -1
                gk(i).delete()
            Next

            gk.Clear()
        End Sub

        ''' <summary>
        ''' Any exception thrown by stopPlay is swallowed, so ending a shout never throws from here.
        ''' </summary>
        Private Sub stopShoutSound()
            Try
                If go IsNot Nothing Then
                    go.stopPlay()
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing unless gl is set. It is also ignored within 500 ms of gu, mid-jump, during
        ''' a lift step or throw, during a melee move, or when canAct is false. gu is not updated
        ''' here.
        ''' </summary>
        Public Sub shout()
            If Not gl Then
                Return
            End If

            Dim nowTime = Now
            Dim sinceLast = nowTime.Subtract(gu)

            If Not (sinceLast.TotalMilliseconds < CDbl(500) OrElse jo OrElse liftEntStep <> -1 OrElse thrownEntInProgress OrElse isPerformingMeleeMove() OrElse canAct() = False) Then
                gm = Now
                meleeAttack_attackInProgress = True
                gp = "balcony_fight_female"
                ' gp keeps the clip name, so shoutTick queries and adjusts this same animation.
                THelper.anim_playPedAnim(hulk, dj.dict, gp, 8.0, THelper.animFlags.normal, False)
                ' A non-zero gr marks that shoutTick has not yet started the sound and facial animation
                ' for this shout.
                gr = CType(-1, Bone)
            End If
        End Sub

        ''' <summary>
        ''' Acts only while meleeAttack_attackInProgress is set. After 100 ms it ends the shout when
        ''' the clip check fails or go is missing or silent. It jumps the clip to 0.6686 and, once
        ''' per shout, starts the sound, facial animation and camera shake. Then it holds the clip
        ''' nearly frozen until 2115 ms have passed.
        ''' </summary>
        Private Sub shoutTick()
            If meleeAttack_attackInProgress Then
                Dim animTime = THelper.anim_getAnimTime(hulk, dj.dict, gp)
                Dim nowTime = Now
                Dim sinceStart = nowTime.Subtract(gm)
                Dim elapsed = sinceStart.TotalMilliseconds

                If elapsed > CDbl(100) Then
                    ' This end check waits 100 ms, which gives the block below a chance to start
                    ' the sound in go before go.isPlaying is tested.
                    meleeAttack_attackInProgress = THelper.anim_isPlayingPedAnim(hulk, dj.dict, gp, 0.6846) AndAlso go IsNot Nothing AndAlso go.isPlaying() = True

                    If meleeAttack_attackInProgress = False Then
                        THelper.anim_stopPedAnim(hulk, dj.dict, gp, 2.0)

                        If bPlayer Then
                            GameplayCamera.StopShaking()
                        End If

                        ' The sound is cut only when the clip ended before 0.6; a shout that got
                        ' past that point lets the sound keep playing.
                        If animTime < 0.6 Then
                            stopShoutSound()
                        End If

                        Return
                    End If
                End If

                ' Times of -1 or lower skip this step. Any earlier time is pushed forward to
                ' 0.6686 at normal speed, and gq restarts at 0.
                If animTime < 0.6686 AndAlso animTime > -1 Then
                    THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 1.0)
                    THelper.anim_setAnimTime(hulk, dj.dict, gp, 0.6686)
                    gq = 0

                    ' shout sets gr to -1, and it is reset to 0 here, so the sound and facial
                    ' animation start only once per shout.
                    If CInt(gr) <> 0 Then
                        gr = CType(0, Bone)
                        go = playShoutSound()
                        Dim trainDict As New THelper.TAnimDict("missexile3@train_")
                        trainDict.request()
                        THelper.anim_playPedAnim(hulk, trainDict.dict, "ex03_train_bike_scene_facial", 8.0, THelper.animFlags.LOOP + THelper.animFlags.SECONDARY_AND_STARTAURPHASE, False)

                        ' The facial clip is moved to 0.184 only if it already reports playing on
                        ' this call.
                        If THelper.anim_isPlayingPedAnim(hulk, trainDict.dict, "ex03_train_bike_scene_facial", 1.0) Then
                            THelper.anim_setAnimTime(hulk, trainDict.dict, "ex03_train_bike_scene_facial", 0.184)
                        End If

                        If bPlayer Then
                            GameplayCamera.Shake(CameraShake.SkyDiving, 1.0F)
                        End If
                    End If
                End If

                ' Example: at 150 ms with time 0.6720, speed drops to 0.01 and time is pinned to
                ' 0.6716 + gq, with gq growing 0.00001 per call. Between 195 and 2115 ms the pin
                ' point becomes 0.6766 and gq restarts once the time falls to 0.6766 or below.
                ' After that, playback resumes at normal speed.
                If elapsed < CDbl(195) Then
                    If animTime > 0.6716 Then
                        THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 0.01)
                        THelper.anim_setAnimTime(hulk, dj.dict, gp, 0.6716 + gq)
                        gq = gq + 0.00001
                    Else
                        THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 1.0)
                    End If
                ElseIf elapsed < CDbl(2115) Then
                    If animTime > 0.6766 Then
                        THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 0.01)
                        THelper.anim_setAnimTime(hulk, dj.dict, gp, 0.6766 + gq)
                        gq = gq + 0.00001
                    Else
                        THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 1.0)
                        gq = 0
                    End If
                Else
                    THelper.anim_setAnimSpeed(hulk, dj.dict, gp, 1.0)
                End If
            End If
        End Sub

        ''' <summary>
        ''' While custom props are in use, the ped is hidden and each prop in gk is reattached when
        ''' detached or when bReattach is set. Props flagged hideInFPS are hidden in first person.
        ''' Outside that mode the ped is shown. The baseball is always made visible; handObject is
        ''' hidden while the lifted entity is shown.
        ''' </summary>
        Public Sub customModelPropTick(ByVal bReattach As Boolean)
            If bUsingCustomModelProps Then
                If hulk.IsVisible Then
                    hulk.IsVisible = False
                End If

                ' The loop runs backward so RemoveAt(i) in the Catch does not shift the indices
                ' still to be visited.
                For i As Integer = gk.Count - 1 To 0 Step -1
                    Try
                        Dim propModel = gk(i)

                        If THelper.Exists(propModel.obj) Then
                            If propModel.obj.IsAttached() = False OrElse bReattach Then
                                propModel.attach(hulk)
                            End If

                            If bFirstPersonView AndAlso propModel.hideInFPS Then
                                If propModel.obj.IsVisible Then
                                    propModel.obj.IsVisible = False
                                End If
                            ElseIf Not propModel.obj.IsVisible Then
                                propModel.obj.IsVisible = True
                            End If
                        End If
                    Catch
                        gk.RemoveAt(i)
                    End Try
                Next

                ' If every prop failed, the set is reloaded: bPlayerCustomProps for the player hulk,
                ' bEnemyCustomProps for others.
                If gk.Count = 0 Then
                    removeProps()

                    If bPlayer Then
                        loadCustomHulkProp(bPlayerCustomProps)
                    Else
                        loadCustomHulkProp(bEnemyCustomProps)
                    End If
                End If
            ElseIf Not hulk.IsVisible Then
                ' Without custom props, the ped itself must be visible again.
                hulk.IsVisible = True
            End If

            If THelper.Exists(baseball) Then
                baseball.IsVisible = True
            End If

            If THelper.Exists(handObject) Then
                handObject.IsVisible = False

                If THelper.Exists(entLifted) Then
                    entLifted.IsVisible = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Releases any lifted entity and baseball first. A dead hulk is replaced by a new ped of
        ''' hulkPedModel with a green blip, moved to the ground under the old body. The stats and
        ''' flags below are then reapplied, and the hulk jumps away. Each Wait yields to the game
        ''' between steps.
        ''' </summary>
        Private Sub recoverHulk()
            If isLifting() Then
                leaveLiftedEntity()
            End If

            If THelper.Exists(baseball) Then
                discardBaseball()
            End If

            Wait(0)

            If hulk.IsDead Then
                ' The ground position is taken from the old body before that ped is deleted.
                Dim groundPos = THelper.getGroundPos(hulk.Position + Vector3.WorldUp * 2.0F)
                Dim newPed = GTA.World.CreatePed(hulkPedModel, THelper.getCreationPos(15.0, 15.0))
                Wait(10)

                ' If creation fails, hulk stays the dead ped and still receives the settings
                ' below.
                If THelper.Exists(newPed) Then
                    If THelper.Exists(hulk) Then
                        hulk.Delete()
                    End If

                    hulk = Nothing
                    hulk = newPed

                    If Not THelper.Exists(hulk) Then
                        hulkList.Remove(Me)
                        Return
                    End If

                    fg = hulk.AddBlip()

                    If THelper.blipExists(fg) Then
                        fg.Color = BlipColor.Green
                    End If

                    hulk.Position = groundPos
                    Wait(0)
                End If
            End If

            Native.Function.Call(Hash.SET_PED_MAX_HEALTH, hulk, enemyHulkHealth)
            hulk.Health = CInt(gv - 100.0)
            Wait(0)
            THelper.disablePedAmbAnims(hulk)
            THelper.setEntityProofs(hulk, False, True, True, True, True, False, False, False)
            Native.Function.Call(Hash.SET_PED_SUFFERS_CRITICAL_HITS, hulk, False)
            Native.Function.Call(Hash.SET_PED_CAN_EVASIVE_DIVE, hulk, False)
            Native.Function.Call(Hash.SET_PED_RAGDOLL_ON_COLLISION, hulk, False)
            Native.Function.Call(Hash.SET_PED_DIES_IN_WATER, hulk, False)
            Native.Function.Call(Hash.SET_PED_DIES_INSTANTLY_IN_WATER, hulk, False)
            Native.Function.Call(Hash.SET_PED_DIES_WHEN_INJURED, hulk, False)
            ' The jump goes to Around(50) of the current position, lifted 50 upward.
            jump(hulk.Position.Around(50.0F) + Vector3.WorldUp * 50.0F, Nothing, False)
        End Sub

        ''' <summary>
        ''' Orders attacker to fight the hulk and puts every live ped in gx into relGroupTroops,
        ''' hostile to relGroupHulks. Missing or failing entries are removed from gx, walking
        ''' backward so removals keep indices valid. The attacker is added only if no entry has the
        ''' same Handle, which keeps gx free of duplicates.
        ''' </summary>
        Private Sub addAttacker(ByVal attacker As Ped)
            Dim isNewAttacker As Boolean = True
            attacker.AlwaysKeepTask = True
            attacker.Task.FightAgainst(hulk)

            For i As Integer = gx.Count - 1 To 0 Step -1
                Try
                    Dim groupPed = gx(i)

                    If THelper.Exists(groupPed) Then
                        Call Native.Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, groupPed, relGroupTroops)
                        Call Native.Function.Call(Hash.SET_RELATIONSHIP_BETWEEN_GROUPS, 5, relGroupTroops, relGroupHulks)

                        If isNewAttacker AndAlso groupPed.Handle = attacker.Handle Then
                            isNewAttacker = False
                        End If
                    Else
                        gx.RemoveAt(i)
                    End If
                Catch
                    gx.RemoveAt(i)
                End Try
            Next

            If isNewAttacker Then
                gx.Add(attacker)
                Call Native.Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, attacker, relGroupTroops)
                Call Native.Function.Call(Hash.SET_RELATIONSHIP_BETWEEN_GROUPS, 5, relGroupTroops, relGroupHulks)
            End If
        End Sub

        ''' <summary>
        ''' Skipped when bNoArmyVehicles is set, or for the player's hulk while any enemy hulk
        ''' targets the player character. Enemy hulks dispatch while fewer than 2 heavy cars exist;
        ''' the player's hulk also needs wanted level 4 or more.
        ''' </summary>
        Private Sub dispatchMilitary()
            If bNoArmyVehicles Then
                Return
            End If

            If bPlayer AndAlso hulkList.Count > 1 Then
                For Each other In hulkList
                    If Not other.bPlayer AndAlso THelper.Exists(other.hulk) AndAlso THelper.Exists(other.ai_targetEntity) AndAlso other.ai_targetEntity.Handle = GTA.Game.Player.Character.Handle Then
                        Return
                    End If
                Next
            End If

            If (Not bPlayer AndAlso THelper.getHeavyCarsList(Nothing).Count < 2) OrElse (bPlayer AndAlso GTA.Game.Player.WantedLevel >= 4 AndAlso THelper.getHeavyCarsList(Nothing).Count < 2) Then
                Dim nowTime = Now
                Dim sinceDispatch = nowTime.Subtract(gz)

                ' The threshold is redrawn on every call, so each check compares against a fresh
                ' value from 50000 to 64999 ms.
                If sinceDispatch.TotalMilliseconds > mRandom.Next(50000, 65000) Then
                    gz = Now
                    Dim roll = mRandom.NextDouble()
                    THelper.heavyHeliDistFronGround = 15
                    ' Every dispatch sends an insurgent first, then one extra vehicle picked by
                    ' roll.
                    THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.insurgent, 200, 3000, 5000)

                    ' ha rises by 1 per dispatch, up to 10, so for an enemy hulk the heavier set
                    ' is used from the 4th dispatch on. Example: roll 0.7 sends a savage in the
                    ' heavier set and a buzzard in the lighter one; roll 0.5 sends a valkyrie in
                    ' either.
                    If (bPlayer AndAlso GTA.Game.Player.WantedLevel > 4) OrElse ha > CShort(2) Then
                        If roll < 0.3 Then
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.tank, 100, -1, 5000)
                        ElseIf roll < 0.63 Then
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.valkyrie, 100, 3000, 5000)
                        Else
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.savage, 100, 5000, 2000)
                        End If
                    Else
                        If roll < 0.3 Then
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.insurgent, 3000, -1, 5000)
                        ElseIf roll < 0.63 Then
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.valkyrie, 3000, -1, 5000)
                        Else
                            THelper.dispatchHeavyCar(hulk, hulk, THelper.HeavyCarType.buzzard, 3000, -1, 5000)
                        End If
                    End If

                    If ha < CShort(10) Then
                        ha = CShort(ha + 1)
                    End If
                End If
            End If
        End Sub
    End Class

End Class
