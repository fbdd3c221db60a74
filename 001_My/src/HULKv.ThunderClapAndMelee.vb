' Drives a ped's ground-slam move and its close-range melee attacks, one game tick at a time.
' thunderClapTick steps through animation stages kept in ij and timed from ik. At the slam stage
' it knocks down, damages and pushes nearby peds, dents and pushes nearby vehicles and, unless
' switched off, flings nearby props, then holds the pose and releases it. meleeAttack does one of
' four things: throws a lifted entity, starts a baseball attack, leaps toward a distant target, or
' plays a queued TMeleeAttack. It builds the seven moves in iq on first use and draws them through
' the queue ip, while meleeMovesTick advances every move and a melee already in progress cancels
' the slam. isOwnEntity and pruneOwnEntities read and trim the list io, and checkVehicleContacts
' passes touched and nearby vehicles to handleVehicleContact.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        ''' <summary>
        ''' Ground-slam state machine driven by ij. -1 is idle, 0 starts the wind-up anim, 1 holds
        ''' the wind-up, 2 plays the slam and applies its effects once, 3 freezes the pose for 300
        ''' ms, and 4 waits a further 500 ms and then ends. Each call advances at most one stage.
        ''' While meleeAttack_attackInProgress is set, the state is forced to idle on every call.
        ''' </summary>
        Private Sub thunderClapTick()
            ' This check comes first, so a melee already in progress cancels any slam stage,
            ' including one set moments before.
            If Me.meleeAttack_attackInProgress Then
                Me.ij = -1
            ElseIf Me.ij = 0 Then
                ' The wind-up is requested at most once per 100 ms until the game reports it
                ' playing. ik is reset on each request so the clip is not restarted on every
                ' frame.
                If Not THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 1) AndAlso Now.Subtract(Me.ik).TotalMilliseconds > 100 Then
                    THelper.anim_playPedAnim(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 5, THelper.animFlags.armFullbody Or THelper.animFlags.noInterruptToOtherAnims, False)
                    Me.ik = Now
                End If
                ' ij moves on only once the clip is confirmed playing, so stage 1 never writes
                ' times into a clip that has not started.
                If THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 1) Then
                    Me.ij = 1
                    Me.ik = Now
                End If
            ElseIf Me.ij = 1 Then
                ' Speed 0.1 almost stops the clip's own playback, so the time writes below decide
                ' the pose.
                THelper.anim_setAnimSpeed(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 0.1)
                Dim num As Double = THelper.anim_getAnimTime(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3")
                ' A time under 0.8, such as just after the clip starts, is snapped to 0.89 so the
                ' hold swings inside the 0.89 to 0.95 band.
                If num < 0.8 Then
                    num = 0.89
                End If
                ' im gives the sign of each 0.0015 step. From 0.89 with im at 1, about 41 calls
                ' pass 0.95, im flips to -1, and the time walks back until it drops under 0.89. No
                ' branch here leaves stage 1; the swing continues until ij is changed to 2.
                num += 0.0015 * Me.im
                If num > 0.95 Then
                    Me.im = -1
                ElseIf num < 0.89 Then
                    Me.im = 1
                End If
                THelper.anim_setAnimTime(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", num)
            ElseIf Me.ij = 2 Then
                ' Same retry pattern as the wind-up: at most every 100 ms, tasks are cleared, any
                ' old instance of the slam clip is stopped with a 1000 blend-out, and the clip is
                ' started again at blend speed 8.2.
                If Not THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 1) Then
                    If Now.Subtract(Me.ik).TotalMilliseconds > 100 Then
                        Me.hulk.Task.ClearAllImmediately()
                        THelper.anim_stopPedAnim(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 1000)
                        THelper.anim_playPedAnim(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 8.2, THelper.animFlags.normal, False)
                        Me.customModelPropTick(True)
                        Me.ik = Now
                    End If
                End If
                ' Effects can fire in the same call that started the clip. The branch ends by
                ' setting ij to 3, so each slam applies them once.
                If THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 1) Then
                    ' A Bullet-type explosion placed 15 units below the ped, with the ped passed
                    ' as its owner.
                    THelper.addExplosion(Me.hulk.Position + Vector3.WorldDown * 15.0F, THelper.TExplosionType.Bullet, 0.1, 0.45, False, True, Me.hulk)
                    Me.playAttackSound()
                    If Me.bPlayer Then
                        GameplayCamera.Shake(CameraShake.MediumExplosion, 0.1F)
                    End If
                    ' The search radius scales with il: 35 at il 1, 70 at il 2. Peds in vehicles
                    ' and the slamming ped itself are skipped. Each ped has its own Try, so one
                    ' failure does not stop the rest.
                    For Each nearPed As Ped In World.GetNearbyPeds(Me.hulk, CSng(35.0 * Me.il))
                        Try
                            If THelper.Exists(nearPed) AndAlso Not nearPed.IsInVehicle() AndAlso nearPed.Handle <> Me.hulk.Handle Then
                                If nearPed.IsAttached() Then
                                    nearPed.Detach()
                                End If

                                ' CShort throws once 2000 * il passes 32767 (il above about
                                ' 16.38). The Catch then drops that ped from every later step.
                                THelper.setPedToRagdoll(nearPed, CShort(2000.0 * Me.il), CShort(2000.0 * Me.il), 0, True, True, False)
                                THelper.damagePed(nearPed, CInt(50.0 * Me.il * THelper.targetDamCoef(nearPed)), 1)
                                ' The falloff counts down from 35. At distance 5 it is (35 - 5) /
                                ' 15 = 2.0, which passes 0.5 and adds 100 * il more damage. At
                                ' distance 30 it is 0.33, so only the base damage applies. Beyond
                                ' 35, which the radius allows when il is above 1, it turns
                                ' negative and is set to 0.1.
                                Dim num2 As Double = (35.0F - nearPed.Position.DistanceTo(Me.hulk.Position)) / 15.0F
                                If num2 > 0.5 Then
                                    THelper.damagePed(nearPed, CInt(100.0 * Me.il * THelper.targetDamCoef(nearPed)), 1)
                                ElseIf num2 < 0.0 Then
                                    num2 = 0.1
                                End If
                                ' The push runs from the slamming ped toward a point 2 above the
                                ' target. It is scaled by the falloff, 3 and il, and applied at an
                                ' offset from the target's centre.
                                nearPed.ApplyForce((nearPed.Position + Vector3.WorldUp * 2.0F - Me.hulk.Position) * CSng(num2) * 3.0F * CSng(Me.il), Vector3.WorldEast + Vector3.WorldNorth)
                                ' Only a ped holding a weapon object loses its current weapon,
                                ' with its ammo emptied first.
                                Dim weaponEntity As Entity = Native.Function.[Call](Of Entity)(Hash.GET_WEAPON_OBJECT_FROM_PED, New InputArgument() {nearPed, 1})
                                If THelper.Exists(weaponEntity) Then
                                    nearPed.Weapons.Current.Ammo = 0
                                    nearPed.Weapons.Remove(nearPed.Weapons.Current)
                                End If
                            End If
                        Catch
                        End Try
                    Next
                    ' Vehicles use a smaller radius, 25 * il, and each has its own Try.
                    For Each nearVeh As Vehicle In World.GetNearbyVehicles(Me.hulk, CSng(25.0 * Me.il))
                        Try
                            If THelper.Exists(nearVeh) Then
                                ' The offset runs -0.5, -0.25, 0, 0.25, 0.5, giving five damage
                                ' points. Each sits 2 units from the vehicle's position toward the
                                ' slamming ped, raised by the offset, and is turned into a
                                ' vehicle-local offset before SET_VEHICLE_DAMAGE.
                                Dim num3 As Double = -0.5

                                Do
                                    Dim vector As Vector3 = nearVeh.Position + Vector3.Normalize(Me.hulk.Position - nearVeh.Position) * 2.0F
                                    vector = Native.Function.[Call](Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, New InputArgument() {nearVeh, vector.X, vector.Y, vector.Z + num3})
                                    Native.Function.[Call](Hash.SET_VEHICLE_DAMAGE, New InputArgument() {nearVeh, vector.X, vector.Y, vector.Z, 400.0, 400.0, 1})
                                    num3 += 0.25
                                Loop While num3 <= 0.5
                                THelper.ptfx_triggerOnEntity(nearVeh, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, Vector3.Zero, 1)
                                If nearVeh.Model.IsBike Then
                                    THelper.evadePassengers(nearVeh, Nothing, CType(0, WeaponHash))
                                End If
                                ' This falloff counts from 20 while the search reaches 25. At
                                ' distance 10 it is 0.67, so doors may break. At 15 it is 0.33.
                                ' Between 20 and 25 it is negative and becomes 0.1. Doors can only
                                ' break within 12.5 units.
                                Dim num4 As Double = (20.0F - nearVeh.Position.DistanceTo(Me.hulk.Position)) / 15.0F
                                If num4 > 0.5 Then
                                    ' Indices 0 through 7 are tried, each with an independent 50%
                                    ' chance, so a close vehicle loses about four doors on
                                    ' average.
                                    Dim k As Short = 0

                                    Do
                                        If HULKv.mRandom.NextDouble() < 0.5 Then
                                            nearVeh.BreakDoor(CType(k, VehicleDoor))
                                        End If
                                        k += 1S
                                    Loop While k <= 7S
                                ElseIf num4 < 0.0 Then
                                    num4 = 0.1
                                End If
                                ' Same push shape as for peds, further scaled by getMassCoef for
                                ' the vehicle.
                                nearVeh.ApplyForce((nearVeh.Position + Vector3.WorldUp * 2.0F - Me.hulk.Position) * CSng(num4) * 3.0F * CSng(Me.il) * CSng(THelper.getMassCoef(nearVeh)), Vector3.WorldEast + Vector3.WorldNorth)
                            End If
                        Catch
                        End Try
                    Next
                    ' When HULKv.bImpactsLeavePropsAlone is set, props are not touched at all.
                    If Not HULKv.bImpactsLeavePropsAlone Then
                        ' The prop radius is 10 * il, capped at 20: 10 at il 1, 20 from il 2
                        ' upward.
                        For Each nearProp As Prop In World.GetNearbyProps(Me.hulk.Position, CSng(System.Math.Min(20.0, 10.0 * Me.il)))
                            Try
                                ' Entities in io and props attached to a ped are left in place.
                                ' Every other prop is detached first so the force can move it
                                ' freely.
                                If THelper.Exists(nearProp) AndAlso Not Me.isOwnEntity(nearProp) Then
                                    Dim entityAttachedTo As Entity = nearProp.GetEntityAttachedTo()
                                    If THelper.Exists(entityAttachedTo) AndAlso entityAttachedTo.Model.IsPed Then
                                        Continue For
                                    End If
                                    nearProp.Detach()
                                    If nearProp.IsOnScreen Then
                                        THelper.ptfx_triggerOnEntity(nearProp, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.Zero, Vector3.Zero, 1)
                                    End If
                                    ' Within the 20-unit search this gives at least 1.0, for
                                    ' example 2.0 at distance 5. The 0.1 floor is kept for
                                    ' consistency with the other loops.
                                    Dim num5 As Double = (35.0F - nearProp.Position.DistanceTo(Me.hulk.Position)) / 15.0F
                                    If num5 < 0.0 Then
                                        num5 = 0.1
                                    End If
                                    nearProp.ApplyForce((nearProp.Position + Vector3.WorldUp * 2.0F - Me.hulk.Position) * CSng(num5) * 3.0F * CSng(Me.il), Vector3.WorldEast + Vector3.WorldNorth)
                                End If
                            Catch
                            End Try
                        Next
                    End If
                    ' One large effect placed 7 units in front of the ped and 2 below it, rotated
                    ' with the given angles.
                    THelper.ptfx_triggerOnEntity(Me.hulk, "scr_carsteal4_tyre_spiked", "scr_carsteal3", Vector3.RelativeFront * 7.0F + Vector3.RelativeBottom * 2.0F, New Vector3(0.0F, -90.0F, 90.0F), 10)
                    Me.ik = Now
                    Me.ij = 3
                End If
            ElseIf Me.ij = 3 Then
                ' Time and speed are written on every call for 300 ms, so the slam pose stays
                ' pinned at 0.52 even if something nudges the clip.
                THelper.anim_setAnimTime(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 0.52)
                THelper.anim_setAnimSpeed(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 0.0)
                If Now.Subtract(Me.ik).TotalMilliseconds > 300 Then
                    Me.ik = Now
                    Me.ij = 4
                End If
            ElseIf Me.ij = 4 AndAlso Now.Subtract(Me.ik).TotalMilliseconds > 500 Then
                ' The clip ends with a short blend-out of 3, the slam returns to idle, and
                ' madAmount rises by 0.1 * il per finished slam (0.1 at il 1).
                THelper.anim_stopPedAnim(Me.hulk, HULKv.dh.dict, "sol_5_bedroom_shoot_mw", 3)
                Me.ij = -1
                Me.madAmount += Me.il * 0.1
            End If
            ' While a slam is active the ped faces the camera (a player ped with isLookingBehind false)
            ' or the directionToTarget direction.
            If Me.ij > -1 Then
                If Me.bPlayer AndAlso Not HULKv.isLookingBehind() Then
                    Me.hulk.Heading = CSng(THelper.directionToHeading(GameplayCamera.Direction))
                Else
                    Me.hulk.Heading = CSng(THelper.directionToHeading(Me.directionToTarget(Nothing)))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Linear scan of io by handle. Entries that no longer exist are skipped. If prp is
        ''' Nothing, reading prp.Handle throws inside the Try, so the result is False rather than an
        ''' exception.
        ''' </summary>
        Private Function isOwnEntity(ByVal prp As Entity) As Boolean
            For Each current As Entity In Me.io
                Try
                    If THelper.Exists(current) AndAlso current.Handle = prp.Handle Then
                        Return True
                    End If
                Catch
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' Walks backward so RemoveAt never shifts an index that has not been visited yet. The
        ''' Throw sends a missing entity and any exception from Exists down the same removal path.
        ''' </summary>
        Private Sub pruneOwnEntities()
            For i As Integer = Me.io.Count - 1 To 0 Step -1
                Try
                    If Not THelper.Exists(Me.io(i)) Then
                        Throw New Exception("gone")
                    End If
                Catch ex As Exception
                    Me.io.RemoveAt(i)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Every move in iq is ticked on each call, whether or not it is currently attacking.
        ''' </summary>
        Private Sub meleeMovesTick()
            For Each meleeMove As TMeleeAttack In Me.iq
                meleeMove.tick()
            Next
        End Sub

        ''' <summary>
        ''' True as soon as any move reports an attack in progress. meleeAttack uses this to refuse
        ''' to start another one.
        ''' </summary>
        Private Function isPerformingMeleeMove() As Boolean
            For Each meleeMove As TMeleeAttack In Me.iq
                If meleeMove.bPerformingMeleeAttack Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Does nothing while currentVeh exists. customModelPropTick(True) runs before the
        ''' in-progress check, so it runs even when the call is then refused.
        ''' </summary>
        Public Sub meleeAttack(ByVal eTarget As Entity, Optional ByVal dSpeedCoef As Double = 1.0, Optional ByVal bAutoCall As Boolean = False)
            If Not THelper.Exists(Me.currentVeh) Then
                Me.customModelPropTick(True)
                If Me.meleeAttack_attackInProgress Then
                    Return
                End If
                ' A lifted entity is thrown instead of striking. A player not looking behind aims
                ' with the camera; any other case aims at directionToTarget(Nothing).
                If Me.isLifting() Then
                    Dim vector As Vector3
                    If Me.bPlayer AndAlso Not HULKv.isLookingBehind() Then
                        vector = GameplayCamera.Direction
                    Else
                        vector = Me.directionToTarget(Nothing)
                    End If
                    Me.thrownEnt(vector, eTarget)
                Else
                    ' kk is set just below when a leap starts, so a pending leap also blocks
                    ' further calls.
                    If Me.kf OrElse Me.jo OrElse Me.kk OrElse Me.inAir Then
                        Return
                    End If
                    If Me.isPerformingMeleeMove() Then
                        Return
                    End If
                    ' A 500 ms cooldown measured from gu, skipped when bAutoCall is set. gu is
                    ' only updated on the unarmed path, not on the baseball path.
                    If Now.Subtract(Me.gu).TotalMilliseconds < 500.0 AndAlso Not bAutoCall Then
                        Return
                    End If
                    If THelper.Exists(Me.baseball) Then
                        HULKv.escalateWantedLevel(Me.hulk.Handle)
                        Me.startBaseballAttack(eTarget)
                    Else
                        ' The moves are built once and reused. Each move's times rise in order,
                        ' for example 0.1678, 0.3178, 0.4278, 0.6378 for the first.
                        If Me.iq.Count = 0 Then
                            Dim meleeMove As TMeleeAttack = New TMeleeAttack(Me.hulk) With {
                                .anim = "plyr_takedown_rear_lefthook"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_core")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                            meleeMove.playSpeed = 1.5
                            meleeMove.startTime = 0.1678
                            meleeMove.hitTime = 0.3178
                            meleeMove.endAttackTime = 0.4278
                            meleeMove.endFinishTime = 0.6378
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "plyr_stealth_kill_unarmed_hook_r"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_stealth")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                            meleeMove.playSpeed = 1.5
                            meleeMove.extraAttackerPush = 1.1
                            meleeMove.startTime = 0.082
                            meleeMove.hitTime = 0.262
                            meleeMove.endAttackTime = 0.312
                            meleeMove.endFinishTime = 0.532
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "plyr_takedown_front_backslap"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_variations")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 2.0F
                            meleeMove.hitTime += 0.02
                            meleeMove.playSpeed = 1.5
                            meleeMove.startTime = 0.101
                            meleeMove.hitTime = 0.2417
                            meleeMove.endAttackTime = 0.301
                            meleeMove.endFinishTime = 0.591
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "plyr_failed_takedown_front_waisthit"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_core_fps")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 0.5F
                            meleeMove.playSpeed = 1.5
                            meleeMove.fxBone = Bone.SKEL_R_Foot
                            meleeMove.startTime = 0.04
                            meleeMove.hitTime = 0.17
                            meleeMove.endAttackTime = 0.24
                            meleeMove.endFinishTime = 0.39
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "plyr_psycho_front_takedown"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_core_fps")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 0.5F
                            meleeMove.playSpeed = 1.5
                            meleeMove.fxBone = Bone.SKEL_R_Foot
                            meleeMove.startTime = 0.0
                            meleeMove.hitTime = 0.18
                            meleeMove.endAttackTime = 0.25
                            meleeMove.endFinishTime = 0.44
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "ground_attack_0_long_psycho"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_core_psycho")
                            meleeMove.hitDir = Vector3.RelativeFront * 3.0F + Vector3.RelativeTop * 0.5F
                            meleeMove.playSpeed = 1.5
                            meleeMove.fxBone = Bone.SKEL_R_Foot
                            meleeMove.startTime = 0.1
                            meleeMove.hitTime = 0.23
                            meleeMove.endAttackTime = 0.29
                            meleeMove.endFinishTime = 0.4
                            ' Only moves with bGroundSpotAttack set are picked when the target is
                            ' noticeably lower than the ped; the two last moves here carry it.
                            meleeMove.bGroundSpotAttack = True
                            Me.iq.Add(meleeMove)
                            meleeMove = New TMeleeAttack(Me.hulk) With {
                                .anim = "ground_attack_on_spot_psycho_a"
                            }
                            meleeMove.setAnimSet("melee@unarmed@streamed_core_psycho")
                            meleeMove.hitDir = Vector3.RelativeFront * 1.0F + Vector3.RelativeBottom
                            meleeMove.playSpeed = 1.5
                            meleeMove.fxBone = Bone.SKEL_R_Foot
                            meleeMove.startTime = 0.09
                            meleeMove.hitTime = 0.297
                            meleeMove.endAttackTime = 0.437
                            meleeMove.endFinishTime = 0.597
                            meleeMove.bGroundSpotAttack = True
                            meleeMove.bHighPointAttack = False
                            Me.iq.Add(meleeMove)
                        End If
                        ' user is reassigned on every call, so the moves always act for the
                        ' current hulk ped.
                        For Each meleeMove As TMeleeAttack In Me.iq
                            meleeMove.user = Me.hulk
                        Next
                        Dim flag As Boolean = False
                        If THelper.Exists(eTarget) AndAlso THelper.isPed(eTarget) Then
                            ' The same bone id is read on both peds. The ground case applies when
                            ' the target's bone is more than 0.5 lower, for example a target at
                            ' -0.8 relative.
                            Dim targetBonePos As Vector3 = Native.Function.[Call](Of Vector3)(Hash.GET_PED_BONE_COORDS, New InputArgument() {eTarget, 24818, 0, 0, 0})
                            Dim ownBonePos As Vector3 = Native.Function.[Call](Of Vector3)(Hash.GET_PED_BONE_COORDS, New InputArgument() {Me.hulk, 24818, 0, 0, 0})
                            flag = (targetBonePos.Z - ownBonePos.Z < -0.5)
                        End If
                        If flag Then
                            ' In the ground case the queue is emptied and random indices are drawn
                            ' until a ground-flagged move turns up. That leaves exactly one move
                            ' in ip.
                            Me.ip.Clear()

                            Do While Me.ip.Count = 0
                                Dim num As Short = CShort(HULKv.mRandom.[Next](0, Me.iq.Count))
                                If Me.iq(num).bGroundSpotAttack AndAlso Not Me.ip.Contains(Me.iq(num)) Then
                                    Me.ip.Add(Me.iq(num))
                                    Exit Do
                                End If
                            Loop
                        ElseIf Me.ip.Count = 0 Then

                            ' When the queue is empty it is refilled with every move in random
                            ' order. Repeated draws are discarded, so all seven play once before
                            ' any repeats.
                            Do While Me.ip.Count < Me.iq.Count
                                Dim num As Short = CShort(HULKv.mRandom.[Next](0, Me.iq.Count))
                                If Not Me.ip.Contains(Me.iq(num)) Then
                                    Me.ip.Add(Me.iq(num))
                                End If
                            Loop
                        End If
                        Me.gu = Now
                        If THelper.Exists(eTarget) Then
                            ' The aim point leads the target by 0.7 s of its velocity, then backs
                            ' off toward the ped: half the model's Y dimension for a vehicle (2.25
                            ' for a length of 4.5), or 1 unit for anything else.
                            Dim vector4 As Vector3 = eTarget.Position + eTarget.Velocity * 0.7F
                            Dim vector5 As Vector3 = Vector3.Normalize(vector4 - Me.hulk.Position)
                            If THelper.isVehicle(eTarget) Then
                                vector4 -= vector5 * eTarget.Model.GetDimensions().Y * 0.5F
                            Else
                                vector4 -= vector5
                            End If
                            ' A target still over 10 away triggers a leap instead of a strike,
                            ' unless ir already exists or the call is automatic. No move is taken
                            ' from the queue, but gu has been updated, so a manual retry within
                            ' 500 ms is refused.
                            If vector4.DistanceTo(Me.hulk.Position) > 10.0F Then
                                If Not THelper.Exists(Me.ir) AndAlso Not bAutoCall Then
                                    Me.ir = eTarget
                                    Me.kk = True
                                    Me.jump(Nothing, Me.ir, False)
                                End If
                                Return
                            End If
                            ' A player facing forward aims by camera rotation, otherwise by the
                            ' rotation toward the target. Pitch is raised by 35, and a non-player
                            ' ped then takes its own rotation instead.
                            Dim rotation As Vector3 = GameplayCamera.Rotation
                            If Not Me.bPlayer OrElse HULKv.isLookingBehind() Then
                                rotation = THelper.directionToRotation(Me.directionToTarget(eTarget), 0.0)
                            End If
                            rotation.X += 35.0F
                            If Not Me.bPlayer Then
                                rotation = Me.hulk.Rotation
                            End If
                            ' Only the head of the queue is used and then removed, so the next
                            ' call gets the next shuffled move.
                            Me.ip(0).speedCoef = dSpeedCoef
                            Me.ip(0).attack(eTarget, THelper.RotationToDirection(rotation), Nothing)
                            Me.ip.RemoveAt(0)
                        ElseIf Me.bPlayer Then
                            Dim rotation2 As Vector3 = GameplayCamera.Rotation
                            rotation2.X += 35.0F
                            If Not Me.bPlayer Then
                                rotation2 = Me.hulk.Rotation
                            End If
                            Me.ip(0).speedCoef = dSpeedCoef
                            Me.ip(0).attack(Nothing, THelper.RotationToDirection(rotation2), THelper.RotationToDirection(rotation2))
                            Me.ip.RemoveAt(0)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A zero-length capsule of radius 1, 0.5 above the ped, that ignores the ped itself. The
        ''' hit entity and every vehicle within 10 go to handleVehicleContact. Only the vehicle calls
        ''' are guarded against exceptions.
        ''' </summary>
        Private Sub checkVehicleContacts()
            Dim vector As Vector3 = Me.hulk.Position + Vector3.WorldUp * 0.5F
            Dim rayResult As RaycastResult = World.RaycastCapsule(vector, vector, 1.0F, IntersectOptions.Everything, Me.hulk)
            If rayResult.DitHitEntity Then
                Me.handleVehicleContact(rayResult.HitEntity)
            End If
            ' A vehicle hit by the capsule and also within 10 is passed to handleVehicleContact
            ' twice in the same call.
            For Each veh As Vehicle In World.GetNearbyVehicles(Me.hulk, 10.0F)
                Try
                    Me.handleVehicleContact(veh)
                Catch
                End Try
            Next
        End Sub

    End Class

End Class
