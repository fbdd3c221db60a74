' Drives a ped's lift, carry and throw of another entity as a state machine, and starts a charged
' clap move. updateLiftedEntity picks its branch from shared fields: the throw branch runs while
' thrownEntInProgress is set, the lift step runs while liftEntStep is 0, and the carry step runs
' while it is -1. A 4000 ms watchdog on hw drops everything. Lifted peds hang from handObject, a
' hidden "bmx" vehicle: checkHandObject creates or reattaches it, and hideHandObject parks it
' frozen under the ground. cancelThrow is the common reset. thunderClapStart moves ij from -1 to
' 0, and performThunderClap moves it from 1 to 2 and sets il.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

#Region "Force Unstuck"

#End Region

#Region "Jump on Button"
#End Region


#Region "Status Dictionary"

#End Region


#Region "Grabbing/Throwing"


#End Region

#Region "Niceness"
#End Region


        Private Sub updateLiftedEntity()
            ' hv is true only during the first 200 ms after hw, and it is recomputed before any
            ' early exit.
            Me.hv = Now.Subtract(Me.hw).TotalMilliseconds < 200

            Dim Flag As Boolean = 0
            ' Watchdog: if liftEntStep is not -1 and more than 4000 ms have passed since hw, the whole lift
            ' or throw is abandoned and the entity is detached and made visible again.
            If Me.liftEntStep <> -1 AndAlso Now.Subtract(Me.hw).TotalMilliseconds > 4000 Then
                ' Flag starts False, so flipping it once makes it True, which is the only way it
                ' becomes set.
                Flag = Not Flag
            End If
            If Flag Then
                Me.liftEntStep = -1
                Me.bPickingUpEntStep = 0

                ' The entity may already be gone on the engine side, so failures while detaching
                ' or restoring it are swallowed and the reset still finishes.
                Try
                    If THelper.Exists(Me.entLifted) Then
                        Me.entLifted.Detach()
                        Me.entLifted.IsVisible = True
                        Me.entLifted.ResetAlpha()
                    End If
                Catch ex As Exception
                End Try


                ' cancelThrow stops the throw animation and restores the hulk's collision and
                ' movement before the reference is dropped.
                Me.cancelThrow()
                Me.entLifted = Nothing
                Exit Sub
            End If

            ' The hand object is forced invisible on every pass, including passes where it carries
            ' a ped.
            If THelper.Exists(Me.handObject) Then
                Me.handObject.IsVisible = False
            End If

            If THelper.Exists(Me.entLifted) Then
                Me.entLifted.IsVisible = True


                ' While the hulk has a current vehicle, nothing is carried and the entity is
                ' handed to leaveLiftedEntity.
                If THelper.Exists(Me.currentVeh) Then
                    Me.leaveLiftedEntity()
                    Exit Sub
                End If

                ' The throw branch always exits at its end, so the lift and carry steps never run
                ' during a throw.
                If Me.thrownEntInProgress Then

                    If THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward", 1.0) Then

                        ' Alpha is raised back to full once it falls below 250, which undoes the
                        ' 150 alpha set for the player while carrying.
                        If Me.entLifted.Alpha < 250 Then
                            Me.entLifted.ResetAlpha()
                        End If

                        Dim animTime As Double = THelper.anim_getAnimTime(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward")

                        ' The throw plays at 0.4 speed before 0.0762 and between 0.17 and 0.3, and
                        ' at 1.5 elsewhere. For example, a time of 0.2 gives 0.4 and a time of 0.5
                        ' gives 1.5.
                        If (animTime < 0.0762) OrElse ((animTime > 0.17) AndAlso (animTime < 0.3)) Then
                            THelper.anim_setAnimSpeed(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward", 0.4)
                        Else
                            THelper.anim_setAnimSpeed(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward", 1.5)
                        End If

                        ' The checks run from the latest time to the earliest. Past 0.6542 the
                        ' throw ends, past 0.1652 the entity is released, and below 0.16 it is
                        ' drawn back. Between 0.16 and 0.1652 nothing happens.
                        If animTime > 0.6542 Then
                            Me.cancelThrow()

                            ' Each finished throw adds a random amount in [0, 0.5) to madAmount.
                            Me.madAmount += (0.5 * HULKv.mRandom.NextDouble)
                        ElseIf animTime > 0.1652 Then
                            ' hr is cleared before the release runs, so the release happens only
                            ' once while hr stays false.
                            If Me.hr Then
                                Me.hr = False

                                Me.playAttackSound()

                                Me.entLifted.Detach()

                                Me.hideHandObject()


                                If Me.liftedEntIsped Then
                                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, New InputArgument() {Me.entLifted, 1000.0})
                                    ' Launch speed is hs scaled by 75 and the mass coefficient. A
                                    ' coefficient of 0.5 gives 37.5 times hs.
                                    Me.entLifted.Velocity = ((Me.hs * 75.0!) * CSng(THelper.getMassCoef(Me.entLifted)))
                                    ' The force has the same strength as the velocity and is
                                    ' applied at an offset of one unit north and one unit east.
                                    Me.entLifted.ApplyForce((Me.hs * 75.0!) * CSng(THelper.getMassCoef(Me.entLifted)), (Vector3.WorldNorth + Vector3.WorldEast))

                                    THelper.playSoundFromEntity(-1, "Architect_Fall", Me.entLifted, "FBI_HEIST_SOUNDSET")

                                Else
                                    If Me.bLiftEnt_IsProp Then
                                        ' Props get their speed cap raised before they are queued,
                                        ' so the target speed of 50 is not clipped.
                                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, New InputArgument() {Me.entLifted, 1000.0})
                                    End If

                                    Dim affectedObject As New THelper.TVictim(Me.entLifted)

                                    ' Non-ped entities are not launched here. They are queued in
                                    ' victimList with a direction and a target speed of 50.
                                    affectedObject.flightDir = Me.hs
                                    affectedObject.desiredSpeed = 50

                                    HULKv.victimList.Add(affectedObject)

                                End If
                            End If
                        ElseIf animTime < 0.16 Then
                            ' Before release, the entity is pushed 2 units toward a point behind,
                            ' right of and slightly above the hulk.
                            Me.entLifted.ApplyForce(Vector3.Normalize(Me.hulk.GetOffsetInWorldCoords(Vector3.RelativeBack + Vector3.RelativeRight * 0.7 + Vector3.RelativeTop * 0.2) - Me.hulk.Position) * 2)
                        End If

                    Else
                        ' If the throw animation is not playing, it is restarted at most once
                        ' every 200 ms, and each restart uses up one of the ie retries.
                        If Me.ie > 0 Then
                            If (New TimeSpan(Now.Ticks - Me.jz.Ticks).TotalMilliseconds > 200) Then
                                Me.jz = Now
                                Me.ie -= 1

                                Me.hulk.Task.ClearAnimation(HULKv.dk.dict, "throw_m_fb_forward")

                                THelper.anim_playPedAnim(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward", 8.0, THelper.animFlags.normal, False)
                            End If
                        ElseIf Me.ie <= 0 Then

                            ' Once the retries are spent, the throw is abandoned and the entity is
                            ' left visible in place.
                            Me.entLifted.IsVisible = True

                            Me.entLifted.ResetAlpha()
                            Me.cancelThrow()
                            Me.entLifted = Nothing
                        End If
                    End If
                    Exit Sub
                End If

                If Me.liftEntStep = 0 Then
                    ' fv is re-stamped on every frame of the lift step.
                    Me.fv = Now


                    If THelper.anim_isPlayingPedAnim(Me.hulk, Me.CFAA1.dict, Me.hx, 1.0) Then
                        ' The lift animation runs at 1.5 speed, and any time below hy is jumped
                        ' forward to hy, so its start is skipped.
                        THelper.anim_setAnimSpeed(Me.hulk, Me.CFAA1.dict, Me.hx, 1.5)

                        Dim AnimTime As Double = THelper.anim_getAnimTime(Me.hulk, Me.CFAA1.dict, Me.hx)

                        If AnimTime < Me.hy Then
                            THelper.anim_setAnimTime(Me.hulk, Me.CFAA1.dict, Me.hx, Me.hy)
                        End If

                        ' Past ia the lift completes. Between hz and ia is the pick-up phase
                        ' handled further down.
                        If AnimTime > Me.ia Then
                            THelper.anim_stopPedAnim(Me.hulk, Me.CFAA1.dict, Me.hx, 2.0)

                            If (Not Me.liftedEntIsped AndAlso Not Me.bLiftEnt_IsLampPole) Then
                                ' Held non-ped entities other than lamp poles get a looping
                                ' animation, which the carry step freezes and rocks around ht.
                                THelper.anim_playPedAnim(Me.hulk, HULKv.dj.dict, "balcony_fight_female", 8.0, THelper.animFlags.enablecontinuousanims Or THelper.animFlags.Loop, False)
                            End If

                            Me.BFAAA = Now

                            Me.bPickingUpEntStep = 0

                            ' If reading the model dimensions throws, the size falls back to (0.5,
                            ' 0, 0).
                            Dim modelSize As New Vector3(0.5, 0, 0)
                            Try
                                modelSize = Me.entLifted.Model.GetDimensions
                            Catch ex As Exception

                            End Try

                            ' Vehicles are first set upright with zero rotation, then fixed to the
                            ' hulk's bone 24818 with a 90 degree rotation and no collision.
                            If THelper.isVehicle(Me.entLifted) Then
                                Me.entLifted.Detach()

                                Me.entLifted.Rotation = Vector3.Zero

                                ' Despite its name, vehMinX holds the height of bone 0. diff is
                                ' the vertical gap to the wheel_lr bone, and it lengthens the X
                                ' offset of the attachment.
                                Dim vehMinX As Single = Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, New InputArgument() {Me.entLifted, 0}).Z
                                Dim bootMinX As Single = Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, New InputArgument() {Me.entLifted, Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, New InputArgument() {Me.entLifted, "wheel_lr"})}).Z
                                Dim diff As Single = System.Math.Abs(vehMinX - bootMinX)


                                THelper.attachEntToEnt(Me.entLifted, Me.hulk, 0, THelper.getPedBoneIndex(Me.hulk, 24818), New Vector3(0.95 + diff, 0, 0), New Vector3(0, 90, 0), False, False, False, False, True)


                                'attach set collision off
                                THelper.setCollision(Me.entLifted, False, True)
                            Else
                                ' A ped is hung from the hidden hand object rather than from the
                                ' hulk, so the hand object is created first if it does not exist.
                                If Me.liftedEntIsped Then

                                    Me.checkHandObject(False)

                                    CType(Me.entLifted, Ped).Task.ClearAllImmediately()
                                    Me.entLifted.Detach()

                                    THelper.playSoundFromEntity(-1, "Architect_Fall", Me.entLifted, "FBI_HEIST_SOUNDSET")
                                    THelper.ptfx_triggerOnPedBone(Me.entLifted, 31086, "scr_finale2_blood_entry", "scr_finale2", Vector3.Zero, Vector3.Zero, 1.5)


                                    If CType(Me.entLifted, GTA.Entity).IsAttached Then
                                        CType(Me.entLifted, GTA.Entity).Detach()
                                    End If

                                    ' The player's ragdoll lasts 5000 ms, while other peds ragdoll
                                    ' for 10000 ms.
                                    If Me.entLifted.Handle = Game.Player.Character.Handle Then
                                        THelper.setPedToRagdoll(CType(Me.entLifted, Ped), 5000, 5000, 0, True, True, False)
                                    Else
                                        THelper.setPedToRagdoll(CType(Me.entLifted, Ped), 10000, 10000, 0, True, True, False)
                                    End If


                                    Script.Wait(10)

                                    ' The ped's bone 14201 is physically joined to the hand
                                    ' object's "chassis" bone with zero offsets.
                                    THelper.attachEntToEntPhysically(Me.entLifted, Me.handObject, THelper.getPedBoneIndex(CType(Me.entLifted, Ped), 14201), Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, New InputArgument() {Me.handObject, "chassis"}), Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0.0, False, False, False, 0)

                                    THelper.playScream(CType(Me.entLifted, Ped))

                                    ' If the attach did not take, the ped's handle goes into gj
                                    ' and the lift ends without carrying.
                                    If Not CType(Me.entLifted, GTA.Entity).IsAttached Then
                                        Me.gj.Add(Me.entLifted.Handle)
                                        Me.entLifted.IsVisible = True
                                        Me.entLifted.ResetAlpha()
                                        Me.entLifted = Nothing

                                        Exit Sub
                                    End If

                                Else
                                    If Me.bLiftEnt_IsProToLift Then
                                        Me.entLifted.Detach()

                                        Me.entLifted.Rotation = Vector3.Zero

                                        ' Liftable props use the stored offset ic and rotation id
                                        ' instead of a computed offset.
                                        THelper.attachEntToEnt(Me.entLifted, Me.hulk, 0, THelper.getPedBoneIndex(Me.hulk, 24818), Me.ic, Me.id, 0, 0, 0, 0, 1)

                                        'attach set collision off
                                        THelper.setCollision(Me.entLifted, False, True)
                                    Else

                                        ' Objects that are not liftable props go to equipBaseball and
                                        ' are not held.
                                        If THelper.isObject(Me.entLifted) Then

                                            equipBaseball(Me.entLifted)
                                            Me.entLifted.IsVisible = True
                                            Me.entLifted.ResetAlpha()
                                            Me.entLifted = Nothing

                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If

                            ' liftEntStep becomes -1 only when the entity is still held after the lift.
                            Me.liftEntStep = -1
                        ElseIf AnimTime > Me.hz Then
                            ' bPickingUpEntStep goes from 0 to 1, so the sound, particles and nudge fire once per
                            ' lift.
                            If Me.bPickingUpEntStep = 0 Then
                                If Not Me.liftedEntIsped Then

                                    ' Vehicles and objects get a metal sound and particles at bone
                                    ' 57005, and vehicles also get particles at bone 18905.
                                    ' Anything else gets the blood effect.
                                    If THelper.isVehicle(Me.entLifted) OrElse THelper.isObject(Me.entLifted) Then

                                        THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", Me.entLifted, "")

                                        Dim vec0 As New Vector3(0, 0, 0)

                                        THelper.ptfx_triggerOnPedBone(Me.hulk, 57005, "bul_carmetal", "scr_fbi5a", vec0, vec0, 1.0)

                                        If THelper.isVehicle(Me.entLifted) Then
                                            THelper.ptfx_triggerOnPedBone(Me.hulk, 18905, "bul_carmetal", "scr_fbi5a", vec0, vec0, 1.0)
                                        End If

                                    Else
                                        THelper.playSoundFromEntity(-1, "Architect_Fall", Me.entLifted, "FBI_HEIST_SOUNDSET")

                                        THelper.ptfx_triggerOnPedBone(Me.entLifted, 39317, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1.0)

                                    End If

                                    ' A one-unit upward force is applied to nudge the non-ped
                                    ' entity off the ground.
                                    Me.entLifted.ApplyForce(Vector3.WorldUp)
                                Else
                                    If CType(Me.entLifted, GTA.Entity).IsAttached Then
                                        CType(Me.entLifted, GTA.Entity).Detach()
                                    End If

                                    ' A ped being picked up is detached, ragdolled for 5000 ms and
                                    ' pulled toward the hulk by their position difference.
                                    THelper.setPedToRagdoll(CType(Me.entLifted, Ped), 5000, 5000, 0, True, True, False)

                                    Me.entLifted.ApplyForce(Me.hulk.Position - Me.entLifted.Position)
                                End If

                                Me.bPickingUpEntStep = 1
                            Else
                                If Not Me.liftedEntIsped Then
                                    If THelper.Exists(Me.entLifted) Then
                                        Dim rotVec As Vector3 = THelper.RotationToDirection(Me.hulk.Rotation)
                                        ' On later frames, velocity is set to the vector from the
                                        ' entity to a point 1.9 units ahead of bone 57005 and 2.2
                                        ' units up, so it travels toward that point each frame.
                                        Me.entLifted.Velocity = Me.hulk.GetBoneCoord(57005) + (rotVec * 1.9) + (Vector3.WorldUp * 2.2) - Me.entLifted.Position
                                    End If
                                End If
                            End If

                        End If

                        If Me.liftedEntIsped Then
                            ' While a ped is being lifted, the hulk is also pushed toward it by
                            ' their position difference.
                            Me.hulk.ApplyForce(Me.entLifted.Position - Me.hulk.Position)
                        End If
                    Else
                        ' When the lift animation is not playing, it is restarted at most once
                        ' every 200 ms, throttled through jz.
                        If (New TimeSpan(Now.Ticks - Me.jz.Ticks).TotalMilliseconds > 200) Then
                            Me.jz = Now

                            THelper.anim_playPedAnim(Me.hulk, Me.CFAA1.dict, Me.hx, 8.0, THelper.animFlags.normal, False)
                        End If
                    End If
                ElseIf Me.liftEntStep = -1 Then
                    ' This resets the pick-up phase so the next lift plays its effects again.
                    Me.bPickingUpEntStep = 0

                    ' If the entity, or a ped's hand object, is no longer attached, the carry ends
                    ' and the handle goes into gj.
                    If Not CType(Me.entLifted, GTA.Entity).IsAttached OrElse (Me.liftedEntIsped AndAlso Not CType(Me.handObject, GTA.Entity).IsAttached) Then

                        Me.gj.Add(Me.entLifted.Handle)
                        Me.leaveLiftedEntity()

                        Exit Sub
                    End If


                    If Not Me.liftedEntIsped Then

                        If THelper.anim_isPlayingPedAnim(Me.hulk, HULKv.dj.dict, "balcony_fight_female", 1) Then
                            ' With speed 0, the animation time is moved by hand. Times below ht -
                            ' 0.002 snap to ht, and hu flips sign whenever the time leaves ht ±
                            ' 0.0001. For example, with ht 0.5 and hu 0.001, a read of 0.5 gives
                            ' 0.501, so hu becomes -0.001 and the next frame steps back.
                            THelper.anim_setAnimSpeed(Me.hulk, HULKv.dj.dict, "balcony_fight_female", 0)

                            Dim animTime As Double = THelper.anim_getAnimTime(Me.hulk, HULKv.dj.dict, "balcony_fight_female")

                            animTime += Me.hu

                            If animTime < Me.ht - 0.002 Then
                                animTime = Me.ht

                            End If
                            If (animTime > Me.ht + 0.0001) OrElse (animTime < Me.ht - 0.0001) Then
                                Me.hu *= -1
                            End If
                            THelper.anim_setAnimTime(Me.hulk, HULKv.dj.dict, "balcony_fight_female", animTime)

                        Else

                            ' If the carry animation has stopped, a player carrier sees the entity
                            ' at 150 alpha. The entity is dropped once the hulk is grounded and
                            ' 100 ms have passed since the lift finished.
                            If Me.bPlayer Then
                                Me.entLifted.Alpha = 150
                            End If

                            If Not Me.inAir AndAlso (New TimeSpan(Now.Ticks - Me.BFAAA.Ticks).TotalMilliseconds > 100) Then
                                Me.leaveLiftedEntity()
                            End If

                        End If
                    Else
                        ' A carried ped is let go as soon as it is detached or stops ragdolling.
                        If Not CType(Me.entLifted, GTA.Entity).IsAttached OrElse Not Native.Function.Call(Of Boolean)(Hash.IS_PED_RAGDOLL, New InputArgument() {Me.entLifted}) Then

                            Me.bPickingUpEntStep = 0

                            Me.gj.Add(Me.entLifted.Handle)


                            Me.entLifted.Detach()

                            Me.hideHandObject()

                            Me.entLifted.IsVisible = True
                            Me.entLifted.ResetAlpha()
                            Me.entLifted = Nothing

                        ElseIf Me.velocity.Length > 2 Then
                            ' When the hulk moves faster than 2, the ped follows at 90% of its
                            ' velocity, plus a downward unit and a unit vector toward a point
                            ' slightly right and back of the hulk.
                            Me.entLifted.Velocity = (Me.hulk.Velocity * 0.9) + Vector3.WorldDown + Vector3.Normalize((Me.hulk.GetOffsetInWorldCoords(Vector3.RelativeRight * 0.1 + Vector3.RelativeBack * 0.1)) - Me.hulk.Position)
                        End If
                    End If

                End If
            Else
                ' With no lifted entity left, any throw flag still set is cleared so that
                ' animation and freeze state are restored.
                If Me.thrownEntInProgress Then
                    Me.cancelThrow()
                End If
            End If
        End Sub
        ''' <summary>
        ''' cancelThrow is shared by the watchdog, throw completion and the end of the update. It
        ''' always ends with entLifted set to Nothing.
        ''' </summary>
        Private Sub cancelThrow()
            THelper.anim_stopPedAnim(Me.hulk, HULKv.dk.dict, "throw_m_fb_forward", 4.0)
            THelper.setCollision(Me.hulk, True, True)

            ' The hulk's collision and position freeze are restored here.
            Me.hulk.FreezePosition = False
            Me.thrownEntInProgress = False

            If THelper.Exists(Me.entLifted) Then
                Try
                    Me.entLifted.Detach()
                    Me.entLifted.ResetAlpha()
                    Me.entLifted.IsVisible = True
                Catch ex As Exception

                End Try
            End If

            Me.entLifted = Nothing
        End Sub

        ''' <summary>
        ''' With bJustReAttach set, a missing hand object is not created, and only an existing one
        ''' is reset and reattached.
        ''' </summary>
        Public Sub checkHandObject(bJustReAttach As Boolean)
            If Not THelper.Exists(Me.handObject) Then


                If Not bJustReAttach Then
                    Dim mdl As New GTA.Model("bmx")
                    mdl.Request()

                    ' Creation may return no vehicle, so the object is only set up after an
                    ' existence check.
                    Me.handObject = World.CreateVehicle(mdl, THelper.getCreationPos(15, 15))


                    If THelper.Exists(Me.handObject) Then
                        Me.handObject.IsVisible = False
                        ' A new hand object sits at offset (0.15, 0, 0.05) on bone 57005.
                        ' Reattaching an existing one uses (0.18, 0, 0.37) instead.
                        Me.handObject.AttachTo(Me.hulk, THelper.getPedBoneIndex(Me.hulk, 57005), New Vector3(0.15, 0, 0.05), Vector3.Zero)
                        Script.Wait(10)
                    End If
                End If
            Else
                Me.handObject.IsVisible = False
                ' This reverses hideHandObject: it unfreezes the object and turns its collision
                ' back on before reattaching.
                Me.handObject.FreezePosition = False
                THelper.setCollision(Me.handObject, True, True)

                If THelper.Exists(Me.entLifted) Then
                    Me.entLifted.IsVisible = True
                End If

                Me.handObject.AttachTo(Me.hulk, THelper.getPedBoneIndex(Me.hulk, 57005), New Vector3(0.18, 0, 0.37), Vector3.Zero)
            End If
            ' The hand object is added to io unless isOwnEntity returns true for it.
            If THelper.Exists(Me.handObject) AndAlso Not isOwnEntity(Me.handObject) Then
                Me.io.Add(Me.handObject)
            End If
        End Sub

        ''' <summary>
        ''' The hand object is kept instead of deleted. It is detached, dropped 50 units below the
        ''' ground under the hulk, frozen and made non-colliding, and checkHandObject can bring it
        ''' back.
        ''' </summary>
        Private Sub hideHandObject()
            If THelper.Exists(Me.handObject) Then
                Try
                    Me.handObject.Detach()
                    Me.handObject.Position = THelper.getGroundPos(Me.hulk.Position) + Vector3.WorldDown * 50
                    Me.handObject.FreezePosition = True
                    THelper.setCollision(Me.handObject, False, True)
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' The clap start is ignored in a vehicle, while in the air, while jo is set, or unless ij
        ''' is -1.
        ''' </summary>
        Public Sub thunderClapStart()
            If THelper.Exists(Me.currentVeh) Then
                Exit Sub
            End If


            If Me.ij = -1 AndAlso Not Me.inAir AndAlso Not Me.jo Then
                ' ik is set to one second in the past.
                Me.ik = Now.Subtract(New TimeSpan(0, 0, 1))

                Me.ij = 0
            End If
        End Sub

        Public Sub performThunderClap(ByVal timerToCheck As DateTime)
            If Me.meleeAttack_attackInProgress Then
                Exit Sub
            End If

            If Me.ij = 1 Then

                ' Elapsed milliseconds are capped at 3000, then divided by 1500 with a floor of
                ' 0.5, so il lies between 0.5 and 2. For example, 900 ms gives 0.6, 300 ms gives
                ' 0.5, and 5000 ms gives 2.
                Dim sec As Double = System.Math.Min(3000, (Now.Subtract(timerToCheck)).TotalMilliseconds)
                Me.il = System.Math.Max(0.5, (sec / 1500))

                THelper.anim_stopPedAnim(Me.hulk, HULKv.dg.dict, "bill_ig_1_a_03_ohiknowwhatyouarethinking_3", 2.0)

                ' Setting ij to 2 keeps this block from running again until ij returns to 1.
                Me.ij = 2
                HULKv.escalateWantedLevel(Me.hulk.Handle)

            End If
        End Sub
    End Class
End Class
