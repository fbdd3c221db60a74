' Drives one hulk ped, either the player's or an enemy. The constructor sets up the ped's health,
' movement clipset, sounds and custom props, then adds it to hulkList. shoveAttackTick, called per
' tick, keeps the shove animation going and, once its time passes a threshold, hurls the entities
' queued in iv: peds are ragdolled, damaged and flung, objects go through pushEntity, which checks
' the shared ji list, and vehicles go through shoveVehicle. equipBaseball and loadCustomHulkProp
' attach props to the ped's bones, and canAct gathers the states that block an action.
Imports GTA.Math
Imports GTA

Partial Public Class HULKv
    Inherits Script

    Private Partial Class THulk

        Public hulk As Ped
        Private fp As Entity
        Private gn As Boolean

        Public alive As Boolean
        Public isRagdoll As Boolean
        Public isGettingUp, isGettingIntoVeh As Boolean
        Public currentVeh As Vehicle
        Public velocity, forwardVel As Vector3

        Private ij As Integer

        ''' <summary>
        ''' Entities queued to be hit by the shove; shoveAttackTick hits them all in one pass and
        ''' then empties the list, so each queued entity is hit once.
        ''' </summary>
        Private iv As New List(Of Entity)
        Private iy As String
        Private iz As THelper.TAnimDict

        Private ja As Vector3

        Private jb, jc, jd, BA0AA As Double
        Private CA0A1 As Boolean
        Private je As Date, jf As Boolean, jg As Date
        Private jh As Boolean

        ''' <summary>
        ''' Shared across all hulks; stamped with the current time whenever a shoved ped is flung.
        ''' </summary>
        Private Shared gy As Date

        ''' <summary>
        ''' Shared push records; pushEntity skips any entity already listed here, so an object is
        ''' not thrown twice while it is still recorded.
        ''' </summary>
        Private Shared ji As New List(Of TObjectPush)

        Private Sub shoveAttackTick(Optional ByVal force As Boolean = False)
            Dim GM As Double
            ' The shove is live while forced, while the shove clip plays, or while lifting;
            ' otherwise the else branch tidies up or retries starting the clip.
            If force OrElse THelper.anim_isPlayingPedAnim(hulk, iz.dict, iy, jd) OrElse isLifting() Then

                ' In the b case (lifting, forced, or ij at -1) the anim timing is skipped and GM
                ' stays 0, so the hit depends on b alone, at one tenth of the strength.
                Dim b As Boolean = isLifting() OrElse force OrElse (ij = -1)

                ' CA0A1 marks that a shove was running, so that the else branch clears the clip
                ' and the queue exactly once when it ends.
                CA0A1 = True : je = Now
                If Not b Then
                    THelper.anim_setAnimSpeed(hulk, iz.dict, iy, BA0AA * 1.25)
                    GM = THelper.anim_getAnimTime(hulk, iz.dict, iy)
                    ' Jumps the clip forward so playback never runs before time jb; GM keeps the
                    ' earlier reading.
                    If GM < jb Then THelper.anim_setAnimTime(hulk, iz.dict, iy, jb)
                End If

                Dim e As Double = 1.0#
                If b Then e = 0.1#

                Dim c As Double = jc
                ' Moving faster than 2 lowers the hit threshold to a fifth; for example, with jc
                ' at 0.5 the hit would come once the clip passes 0.1 instead of 0.5.
                If forwardVel.Length > 2 Then c *= 0.2
                If (GM > c) OrElse b Then

                    For Each l As Entity In iv

                        Try
                            ' The entity currently held as the pickup target is never shoved.
                            If THelper.Exists(ai_pickupEntTarget) AndAlso (ai_pickupEntTarget.Handle = l.Handle) Then Continue For

                            If THelper.isPed(l) Then
                                Dim r As Ped = l
                                ' The fling direction blends the hulk's travel direction with the
                                ' direction toward the local offset ja, each normalized, so the
                                ' result can be up to two units long.
                                Dim o As Vector3 = Vector3.Normalize(forwardVel) + Vector3.Normalize(hulk.GetOffsetInWorldCoords(ja) - hulk.Position)
                                ' Strength grows with speed but has a floor: at a speed of 1 it is
                                ' 0.3, and at a speed of 8 it is 0.8.
                                Dim p As Double = System.Math.Max(3.0F, velocity.Length) * 0.1#

                                ' Detaching first lets the ragdoll and the velocity act on the ped
                                ' itself.
                                If l.IsAttached Then l.Detach()

                                THelper.setPedToRagdoll(r, p * 2000, 2000, p, True, True, False)

                                ' A small explosion placed half a metre from the ped, on the
                                ' hulk's side.
                                THelper.addExplosion((l.Position + (Vector3.Normalize(hulk.Position - l.Position) * 0.5F)),
                                                     THelper.TExplosionType.Bike, 0.1#, 0.0#, False, False, Nothing)

                                l.Velocity = (o * 5.0F)
                                l.ApplyForce(o * 5.0F, Vector3.WorldNorth + Vector3.WorldEast)
                                gy = Now

                                Native.Function.Call(CType(&HB8BEC0CA6F0EDB0FUL, Native.Hash), l)

                                Native.Function.Call(CType(&HBC9AE166038A5CECUL, Native.Hash), l, 13, 0, 0)
                                THelper.playSoundFromEntity(-1, "Architect_Fall", l, "FBI_HEIST_SOUNDSET")
                                THelper.ptfx_triggerOnPedBone(l, 39317, "scr_fam1_blood_headshot",
                                                              "scr_family1", Vector3.Zero, Vector3.Zero, 0.5)
                                ' Base damage of 25, scaled per target by targetDamCoef.
                                THelper.damagePed(l, 25 * THelper.targetDamCoef(l), 1)
                                Continue For
                            End If

                            If THelper.isObject(l) Then
                                ' Objects are thrown along the line from the hulk to a point half
                                ' a metre above them, scaled by 10; in the b case they get only a
                                ' tenth of that.
                                pushEntity(l, ((l.Position + (Vector3.WorldUp * 0.5F)) - hulk.Position) * 10.0F * CSng(e), Vector3.WorldNorth + Vector3.WorldEast)
                                Continue For
                            End If

                            If THelper.isVehicle(l) Then
                                shoveVehicle(l, 1.5 * e)

                                THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", l, "")
                                THelper.playSoundFromEntity(-1, "CRASH", l, "PAPARAZZO_03A")
                            End If

                        Catch : End Try

                    Next
                    iv.Clear()
                End If

            Else
                ' The first idle tick after a shove stops the clip and drops any entities still
                ' queued.
                If CA0A1 Then CA0A1 = False : Me.hulk.Task.ClearAnimation(Me.iz.dict, Me.iy) : Me.iv.Clear()

                If jf Then
                    ' A pending start (jf) is dropped once the shove clip is playing or the ped is
                    ' ragdolled.
                    jf = Not isShoveAnimPlaying() AndAlso Not isRagdoll
                    If jf Then
                        ' Retries are throttled to one every 200 ms.
                        If Now.Subtract(jg).TotalMilliseconds > 200 Then
                            jg = Now
                            ' Slow or with jh set, the clip plays full-body; otherwise only the
                            ' upper body plays, with rotation allowed, so the legs keep running.
                            If (velocity.Length < 2.0F) OrElse jh Then
                                THelper.anim_playPedAnim(hulk, iz.dict, iy, 8.0#,
                                                         THelper.animFlags.normal, False)
                            Else
                                THelper.anim_playPedAnim(hulk, iz.dict, iy, 8.0#, (THelper.animFlags.upperBody Or THelper.animFlags.allowRotation), False)

                            End If

                        End If
                    End If
                End If

            End If

        End Sub

        Private Sub pushEntity(ByVal ent As Entity, ByVal vel As Vector3, ByVal offset As Vector3)
            ' Entities already in ji or held as ai_pickupEntTarget are not thrown again.
            For Each c As TObjectPush In ji
                If c.obj.Handle = ent.Handle Then Exit Sub
            Next
            If THelper.Exists(ent) AndAlso THelper.Exists(ai_pickupEntTarget) AndAlso (ai_pickupEntTarget.Handle = ent.Handle) Then Exit Sub
            Dim d As TObjectPush = New TObjectPush(ent, vel, offset)
        End Sub

        Private Function canAct() As Boolean
            ' True only when the ped is alive, not in a vehicle, and not getting up, entering a
            ' vehicle, ragdolled or mid-melee.
            Return alive AndAlso Not (isGettingUp OrElse isGettingIntoVeh OrElse isRagdoll OrElse THelper.Exists(currentVeh) OrElse
                meleeAttack_attackInProgress)
        End Function

        ''' <summary>
        ''' With the player's ped, gives the player the hulk powers; with Nothing, creates an enemy
        ''' hulk near the player. Either way the instance registers in hulkList, which htick runs
        ''' through.
        ''' </summary>
        Public Sub New(p As Ped)
            If p IsNot Nothing Then
                ' The model, clothes and weapons are stored under the player's own model hash,
                ' which disablePowers restores by.
                originalPlayerModel = p.Model
                THelper.storeUserClothes(p, p.Model.Hash)
                THelper.storePedWeapons(p, p.Model.Hash)
                ' An empty hulkModel keeps the player's own character.
                If hulkModel <> "" Then
                    hulkPedModel.Request()
                    Native.Function.Call(Native.Hash.SET_PLAYER_MODEL, Game.Player, hulkPedModel.Hash)
                    ' After the model swap, the player's character is read again so that hulk
                    ' refers to the ped with the new model.
                    Script.Wait(500)
                End If
                hulk = Game.Player.Character
                bPlayer = True
                Native.Function.Call(Native.Hash.SET_PED_MAX_HEALTH, hulk, playerHulkHealth)
                ' Health is set after the maximum so the new value is not capped by the old limit.
                hulk.Health = playerHulkHealth
            Else
                hulkPedModel.Request()
                ' Spawns at a random point within 20 of the player: the point is lifted 50 up,
                ' dropped to the ground beneath, then raised 1 above it.
                hulk = World.CreatePed(hulkPedModel, THelper.getGroundPos(Game.Player.Character.Position.Around(20) + Vector3.WorldUp * 50) + Vector3.WorldUp)
                Script.Wait(10)
                ' If the spawn fails, the instance returns before setup and is never added to
                ' hulkList.
                If Not THelper.Exists(hulk) Then Return
                fg = hulk.AddBlip()
                If THelper.blipExists(fg) Then
                    fg.Color = BlipColor.Green
                End If
                Native.Function.Call(Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, hulk, relGroupHulks)
                bPlayer = False
                Native.Function.Call(Native.Hash.SET_PED_MAX_HEALTH, hulk, enemyHulkHealth)
                hulk.Health = enemyHulkHealth
            End If
            ' gv starts at the starting health.
            gv = hulk.Health
            alive = hulk.IsAlive
            bPowersOn = True

            THelper.disablePedAmbAnims(hulk)
            THelper.setEntityProofs(hulk, False, True, True, True, True, False, False, False)
            movementAnimset = "move_m@fat@a"
            Native.Function.Call(Native.Hash.SET_PED_MOVEMENT_CLIPSET, hulk, movementAnimset, 1.0F)

            ' Start values: -1 is idle for ij and kb, kd is no sound yet, im is the ping-pong
            ' direction of the thunder-clap hold, and hu rocks the lift hold pose around ht.
            ij = -1
            im = 1
            kb = -1
            kd = -1
            gl = True
            gw = 1000
            kh = 80
            ht = 0.6716
            hu = 0.001
            BDAAA = New Vector3(0.1, 0, 0)
            iz = C60A1
            iy = "plyr_stealth_kill_unarmed_hook_r"
            ai_iHulkThunderClapMinTime = 1500

            ' Sound files: .\scripts\HULKv\shout*.wav and attack*.wav.
            If System.IO.Directory.Exists(".\scripts\HULKv") Then
                shoutSoundList.AddRange(System.IO.Directory.GetFiles(".\scripts\HULKv", "shout*.wav"))
                attackSoundList.AddRange(System.IO.Directory.GetFiles(".\scripts\HULKv", "attack*.wav"))
            End If

            If bPlayer Then
                loadCustomHulkProp(bPlayerCustomProps)
            Else
                loadCustomHulkProp(bEnemyCustomProps)
            End If

            hulkList.Add(Me)
        End Sub

        ''' <summary>
        ''' Makes ent (a lamp pole or other prop) the hand-held baseball. False when it is gone.
        ''' </summary>
        Private Function equipBaseball(ent As Entity) As Boolean
            If Not THelper.Exists(ent) Then Return False
            ' Detaching first frees the prop from anything it was attached to before it goes onto
            ' the right hand.
            ent.Detach()
            baseball = ent
            ' Held at the hand bone with offset BDAAA, set to (0.1, 0, 0) in the constructor, and
            ' rotated (-80, 90, 0).
            THelper.attachEntToEnt(baseball, hulk, 0, THelper.getPedBoneIndex(hulk, Bone.SKEL_R_Hand), BDAAA, New Vector3(-80, 90, 0), False, False, False, False, True)
            Return True
        End Function

        ''' <summary>
        ''' When b is set, builds gk from the own INI's [customHulkProps]: propCount entries
        ''' prop1..propN, each "model,bone,offX,offY,offZ,rotX,rotY,rotZ,hideInFPS(0/1)".
        ''' </summary>
        Public Sub loadCustomHulkProp(b As Boolean)
            If Not b Then Return
            ' With propCount missing or 0 the loop runs no times.
            For n As Integer = 1 To mIni.settingsGetInt32("propCount", "customHulkProps", 0, True)
                Dim s() As String = mIni.settingsGetString("prop" & n, "customHulkProps", "", True).Split(","c)
                ' Entries with fewer than nine comma-separated fields are skipped; non-numeric
                ' fields become 0 through Val.
                If s.Length < 9 Then Continue For
                Dim m As New Model(s(0))
                m.Request()
                Dim propModel As New TCustomHulkPropModel(World.CreateProp(m, hulk.Position, False, False), CInt(Val(s(1))),
                                                          New Vector3(CSng(Val(s(2))), CSng(Val(s(3))), CSng(Val(s(4)))),
                                                          New Vector3(CSng(Val(s(5))), CSng(Val(s(6))), CSng(Val(s(7)))))
                ' Only the exact value "1", ignoring surrounding spaces, hides the prop in first
                ' person.
                propModel.hideInFPS = s(8).Trim() = "1"
                ' Props that fail to spawn are neither attached nor kept.
                If THelper.Exists(propModel.obj) Then
                    propModel.attach(hulk)
                    gk.Add(propModel)
                End If
            Next
            ' With no prop created the ped keeps its own look.
            If gk.Count > 0 Then bUsingCustomModelProps = True
        End Sub


    End Class

End Class
