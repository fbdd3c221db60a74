' Handles the character's smash impact, the lifting, dropping and throwing of world entities, and
' the damage those actions deal. liftEntity checks a candidate and stores it in entLifted.
' thrownEnt aims the held entity, assigns it to ig and records the time in ih. thrownEntityHitTick
' then damages peds and vehicles touching ig, using BGAAA so each handle is hit once per throw,
' until five seconds pass. leaveLiftedEntity drops entLifted instead, and isLifting reports
' whether one is held.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports Un4seen.Bass
Imports Un4seen.Bass.AddOn.Fx
Imports Un4seen.Bass.AddOn.Tags

Partial Public Class HULKv
    Inherits Script
    Partial Private Class THulk
        ''' <summary>
        ''' Shared, so the Clear calls in thrownEnt and thrownEntityHitTick empty one list used by
        ''' every THulk instance.
        ''' </summary>
        Private Shared ii As New List(Of Integer)
        ''' <summary>
        ''' Plays two impact sounds and shakes the camera only for the player. Then, if
        ''' ensureImpactVehicle() returns true, it drives hd down beside the hulk, and finally hits
        ''' entities in a narrow cone ahead.
        ''' </summary>
        Private Sub performSmashHit()
            THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", hulk, "")
            THelper.playSoundFromEntity(-1, "CRASH", hulk, "PAPARAZZO_03A")
            If (bPlayer) Then
                GameplayCamera.Shake(CameraShake.MediumExplosion, 0.1)
            End If
            If (ensureImpactVehicle()) Then
                ' Starts 3.5 m along the camera direction.
                Dim newpos As Vector3 = (hulk.Position + GameplayCamera.Direction * 3.5)
                ' NPCs, and the player when isLookingBehind() is true, use directionToTarget's direction
                ' instead of the camera.
                If (Not bPlayer OrElse isLookingBehind()) Then
                    newpos = (hulk.Position + directionToTarget(Nothing) * 3.5)
                End If
                ' Z is replaced by 3 m above the hulk, so only the horizontal part of the
                ' direction counts; for example, a hulk at Z 10 gives Z 13.
                newpos.Z = hulk.Position.Z + 3
                ' attachEntToEnt takes a hulk-relative offset, so the world point is converted
                ' first.
                newpos = hulk.GetOffsetFromWorldCoords(newpos)
                ' Attaching at the offset, waiting a frame and then detaching leaves hd at that
                ' point relative to the hulk.
                Call THelper.attachEntToEnt(hd, hulk, 0, 0, newpos, Vector3.Zero, False, False, False, False, True)
                Script.Wait(0)
                hd.IsVisible = False
                Call hd.Detach()
                hd.FreezePosition = False
                ' Stops the falling hd from colliding with the hulk itself.
                Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, hd, hulk, True)
                Native.Function.Call(Hash.STOP_ENTITY_FIRE, hd)
                Script.Wait(0)
                Dim rot As Vector3 = hulk.Rotation
                rot.Y = 180
                rot.Z -= 15
                rot.X = 20
                hd.Rotation = rot
                ' Raises the speed cap so the 100 m/s downward velocity set next is not limited.
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, hd, 1000.0)
                hd.Velocity = Vector3.WorldDown * 100
                hd.IsVisible = False
            End If
            ' Searches 6 m around a point 2.9 m in front of the hulk.
            Dim arr() As Entity = World.GetNearbyEntities(hulk.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.9), 6)
            For i As Integer = 0 To arr.Length - 1
                Dim pEntity As Entity = arr(i)
                ' An exception on one entity skips only that entity.
                Try
                    If (THelper.Exists(pEntity) AndAlso pEntity.Handle <> hulk.Handle AndAlso Not isOwnEntity(pEntity)) Then
                        Dim pAttachedTo As Entity = pEntity.GetEntityAttachedTo()
                        ' Entities attached to a ped are left alone.
                        If (THelper.Exists(pAttachedTo) AndAlso pAttachedTo.Model.IsPed) Then
                            Continue For
                        End If
                        pAttachedTo = pEntity
                        ' A ped inside a vehicle is redirected to the vehicle, so the vehicle
                        ' takes the hit.
                        If (THelper.isPed(pEntity) AndAlso THelper.Exists(CType(pEntity, Ped).CurrentVehicle)) Then
                            pAttachedTo = CType(pEntity, Ped).CurrentVehicle
                        End If
                        Dim distBetweem As Double = pAttachedTo.Position.DistanceTo(hulk.Position)
                        Dim vDirForward As Vector3 = THelper.RotationToDirection(hulk.Rotation)
                        Dim vPosFront As Vector3 = hulk.Position + vDirForward * distBetweem
                        ' Cone test: the point at the same distance straight ahead must lie within
                        ' half that distance of the target. For a target 4 m away it must be
                        ' within 2 m of that point, about 29 degrees either side. A target at
                        ' distance 0 fails because 0 < 0 is false.
                        If (vPosFront.DistanceTo(pAttachedTo.Position) < distBetweem * 0.5) Then
                            If (THelper.isPed(pAttachedTo)) Then
                                If (pAttachedTo.IsAttached()) Then
                                    pAttachedTo.Detach()
                                End If
                                THelper.setPedToRagdoll(pAttachedTo, 1000, 1000, 0, True, True, False)
                                ' mRandom.Next(100, 200) yields 100 to 199, scaled by
                                ' targetDamCoef.
                                THelper.damagePed(pAttachedTo, mRandom.Next(100, 200) * THelper.targetDamCoef(pAttachedTo), 1)
                            ElseIf (THelper.isObject(pAttachedTo)) Then
                                If (pAttachedTo.IsAttached()) Then
                                    pAttachedTo.Detach()
                                End If
                            End If
                            If (THelper.isVehicle(pAttachedTo)) Then
                                ' Doors 0 to 7 each break with a 50% chance; a failure on one door
                                ' is ignored and the loop goes on.
                                For o As Short = 0 To 7
                                    Try
                                        If (mRandom.NextDouble() < 0.5) Then
                                            CType(pAttachedTo, Vehicle).BreakDoor(CType(o, VehicleDoor))
                                        End If
                                    Catch

                                    End Try
                                Next
                                ' Damage is applied where hd is, expressed in the vehicle's local
                                ' coordinates.
                                Dim pOff As Vector3 = pAttachedTo.GetOffsetFromWorldCoords(hd.Position)
                                Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, pAttachedTo, pOff.X, pOff.Y, pOff.Z, 1000.0, 1000.0, 1)
                            End If
                            ' Only the hj part is scaled by 20 and the mass coefficient; the
                            ' 5-unit downward push is the same for every entity.
                            pAttachedTo.ApplyForce(Vector3.WorldDown * 5 + hj * 20 * CSng(THelper.getMassCoef(pAttachedTo)))
                        End If
                    End If
                Catch

                End Try
            Next
        End Sub
        ''' <summary>
        ''' Acts only while something is lifted and no throw is running.
        ''' </summary>
        Public Sub thrownEnt(dir As Vector3, pTarget As Entity)
            ' thrownEntInProgress blocks a second throw while one is already under way.
            If (THelper.Exists(entLifted) AndAlso Not thrownEntInProgress) Then
                escalateWantedLevel(hulk.Handle)
                thrownEntInProgress = True
                hr = True
                ' Resets the per-throw state so thrownEntityHitTick can hit every entity again.
                ii.Clear()
                ig = entLifted
                ih = Now
                BGAAA.Clear()
                If (THelper.Exists(pTarget)) Then
                    Dim predictedPos As Vector3 = pTarget.Position
                    ' Aim correction applies only beyond 5 m and when the target is on screen.
                    ' Otherwise the caller's dir is kept.
                    If (predictedPos.DistanceTo(hulk.Position) > 5 AndAlso pTarget.IsOnScreen) Then
                        If (THelper.isPed(pTarget)) Then
                            ' Peds are led by 0.25 s of velocity and aimed 1 m low. A ped at
                            ' (10,0,0) moving (4,0,0) from a hulk at the origin gives the
                            ' direction of (11,0,-1).
                            dir = Vector3.Normalize(pTarget.Position + pTarget.Velocity * 0.25 + Vector3.WorldDown - hulk.Position)
                        Else
                            ' Other targets are led by 0.5 s and aimed 0.7 m low.
                            dir = Vector3.Normalize(pTarget.Position + pTarget.Velocity * 0.5 + Vector3.WorldDown * 0.7 - hulk.Position)
                        End If
                    End If
                End If
                hs = dir
                hulk.Heading = THelper.directionToHeading(dir)
                THelper.anim_stopPedAnim(hulk, dj.dict, "balcony_fight_female", 2.0)
                customModelPropTick(True)
                ' The hulk is frozen and its collision turned off while the throw animation plays.
                hulk.FreezePosition = True
                THelper.setCollision(hulk, False, True)
                THelper.addExplosion(hulk.Position + Vector3.WorldDown * 15, THelper.TExplosionType.Bike, 0.1, 0.0, False, False, hulk)
                hulk.Task.ClearAllImmediately()
                THelper.anim_playPedAnim(hulk, dk.dict, "throw_m_fb_forward", 8.0, THelper.animFlags.normal, False)
                ie = 5
            End If
        End Sub
        Private Sub checkExplosionDamage()
            ' Deals 100 damage at most once per second while a real explosion is within 10 m.
            If (Now.Subtract(gy).TotalMilliseconds > 1000 AndAlso THelper.realExplosionInArea(hulk.Position, 10)) Then
                gy = Now
                THelper.damagePed(hulk, 100, 1)
            End If
        End Sub
        Private Sub thrownEntityHitTick()
            ' Runs only while ig exists, is free and moves faster than 4 m/s. The five-second
            ' timeout below is checked only inside this condition, so ig stays set while it is
            ' slower than that.
            If (THelper.Exists(ig) AndAlso Not ig.IsAttached AndAlso ig.Velocity.Length > 4) Then
                For Each p In World.GetNearbyPeds(ig.Position, 10)
                    ' Skips peds already hit, the hulk, peds already ragdolling and peds in
                    ' vehicles; a ped must be touching ig.
                    If (THelper.Exists(p) AndAlso Not BGAAA.Contains(p.Handle) AndAlso p.Handle <> hulk.Handle AndAlso Not p.IsRagdoll AndAlso (p.IsTouching(ig) OrElse ig.IsTouching(p)) AndAlso Not p.IsInVehicle()) Then
                        BGAAA.Add(p.Handle)
                        If (p.IsAttached()) Then
                            p.Detach()
                        End If
                        THelper.damagePed(p, mRandom.Next(100, 200) * THelper.targetDamCoef(p), 1)
                        p.CanRagdoll = True
                        THelper.setPedToRagdoll(p, 2000, 2000, 0, True, True, False)
                    End If
                Next
                ' Vehicles are searched in a wider 15 m radius than peds.
                For Each v In World.GetNearbyVehicles(ig.Position, 15)
                    If (THelper.Exists(v) AndAlso Not BGAAA.Contains(v.Handle) AndAlso (v.IsTouching(ig) OrElse ig.IsTouching(v))) Then
                        BGAAA.Add(v.Handle)
                        Dim p As Vector3 = v.GetOffsetFromWorldCoords(ig.Position)
                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, v, p.X, p.Y, p.Z, 1000.0, 1000.0, 1)
                        ' The impact object gets 0.34 when ig is a ped and 1.0 otherwise; it is
                        ' not stored here.
                        If (THelper.isPed(ig)) Then
                            Dim hitEffect As New THulk.TVehicleImpact(v, 0.34)
                        Else
                            Dim hitEffect As New THulk.TVehicleImpact(v, 1.0)
                        End If
                    End If
                Next
                Dim pNow As Date = Now
                ' Five seconds after ih the throw ends and both hit lists are cleared.
                If (pNow.Subtract(ih).TotalMilliseconds > 5000) Then
                    ig = Nothing
                    BGAAA.Clear()
                    ii.Clear()
                End If
            End If
        End Sub
        Public Function isLifting() As Boolean
            Return THelper.Exists(entLifted)
        End Function
        Public Sub leaveLiftedEntity()
            If (isLifting()) Then
                entLifted.Detach()
                ' Pushes the entity with force 5 toward a point 3 m left of and 1 m above the
                ' hulk.
                entLifted.ApplyForce(Vector3.Normalize(hulk.GetOffsetInWorldCoords(Vector3.RelativeLeft * 3 + Vector3.RelativeTop) - hulk.Position) * 5, Vector3.WorldEast + Vector3.WorldNorth)
                hideHandObject()
                ' Visibility and alpha are restored one frame after hideHandObject().
                Script.Wait(0)
                entLifted.ResetAlpha()
                entLifted.IsVisible = True
                ' Clearing entLifted makes isLifting() false and allows a new lift.
                entLifted = Nothing
                THelper.anim_stopPedAnim(hulk, dj.dict, "balcony_fight_female", 2.0)
                If (bPlayer) Then
                    releaseLiftCam(True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Rejects the call within 1000 ms of the last accepted lift, because timerIgnoreLift is
        ''' reset at the end.
        ''' </summary>
        Public Sub liftEntity(ent As Entity)
            If (Now.Subtract(timerIgnoreLift).TotalMilliseconds < 1000) Then
                Return
            End If
            hw = Now
            ' A player drops the baseball to lift; an NPC holding one does not lift.
            If (THelper.Exists(baseball)) Then
                If (bPlayer) Then
                    Call discardBaseball()
                Else
                    Return
                End If
            End If
            ' Only one entity can be lifted at a time.
            If (THelper.Exists(entLifted)) Then
                Return
            End If
            bLiftEnt_IsProp = THelper.isObject(ent)
            bLiftEnt_IsLampPole = (bLiftEnt_IsProp AndAlso lampPoleHashList.Contains(ent.Model.Hash))
            bLiftEnt_IsProToLift = (bLiftEnt_IsProp AndAlso Not bLiftEnt_IsLampPole AndAlso liftPropHashList_Contains(ent.Model.Hash))
            ' Props are liftable only if they are lamp poles or in the lift list; peds and
            ' vehicles pass this test.
            If (bLiftEnt_IsProp AndAlso Not bLiftEnt_IsLampPole AndAlso Not bLiftEnt_IsProToLift) Then
                Return
            End If
            If (bLiftEnt_IsProToLift) Then
                ic = getLiftPropData(ent).offset
                id = getLiftPropData(ent).rotation
            End If
            liftedEntIsped = THelper.isPed(ent)
            Dim distLift As Double = 2
            ' Props and peds must be within 1.5 m, vehicles within 2 m, unless touching, isEntityAhead()
            ' passes, or the capsule probe hits this entity.
            If (THelper.isObject(ent) OrElse THelper.isPed(ent)) Then
                distLift = 1.5
            End If
            If (ent.Position.DistanceTo(hulk.Position) > distLift AndAlso
                Not ent.IsTouching(hulk) AndAlso Not hulk.IsTouching(ent) AndAlso Not isEntityAhead(ent)) Then
                ' Zero-length capsule of radius 0.5 at 0.4 m ahead and 0.2 m up; the lift proceeds
                ' only if it hits this exact entity.
                Dim vDir As Vector3 = THelper.RotationToDirection(hulk.Rotation)
                Dim vPos As Vector3 = hulk.Position + vDir * 0.4 + Vector3.WorldUp * 0.2
                Dim ray As RaycastResult = World.RaycastCapsule(vPos, vPos, 0.5, IntersectOptions.Everything, hulk)
                If (Not ray.DitHitEntity OrElse Not ray.HitEntity.Handle = ent.Handle) Then
                    Return
                End If
            End If
            ' Trains are refused unless their handle is in BHAAA.
            If (Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, ent.Model.Hash) AndAlso Not BHAAA.Contains(ent.Handle)) Then
                Return
            End If
            ent.Velocity = Vector3.Zero
            ' Sets the hulk moving toward the entity at the gap's length per second; for example,
            ' 1.5 m away gives 1.5 m/s.
            hulk.Velocity = ent.Position - hulk.Position
            hulk.Heading = THelper.directionToHeading(Vector3.Normalize(ent.Position - hulk.Position))
            entLifted = ent
            bPickingUpEntStep = 0
            liftEntStep = 0
            ' Peds and lamp poles use the throw_m_fb_stand animation from dl, and other entities
            ' the pickup animation from di, each with its own set of timing values.
            If (liftedEntIsped OrElse bLiftEnt_IsLampPole) Then
                CFAA1 = dl
                hx = "throw_m_fb_stand"
                ia = 0.165
                ib = 0.31499
                hz = 0.165
                hy = 0.0
            Else
                CFAA1 = di
                hx = "pickup"
                ia = 0.94
                ib = 0.95
                hz = 0.617
                hy = 0.0
            End If
            ' Entities not already owned are added to io.
            If (Not isOwnEntity(entLifted)) Then
                io.Add(entLifted)
            End If
            THelper.anim_playPedAnim(hulk, CFAA1.dict, hx, 8.0, THelper.animFlags.normal, False)
            THelper.addExplosion(hulk.Position + Vector3.WorldDown * 15, THelper.TExplosionType.Bike, 0.1, 0.0, False, False, hulk)
            timerIgnoreLift = Now
            hw = Now

        End Sub
    End Class
End Class
