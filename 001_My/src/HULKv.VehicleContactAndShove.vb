' Decides how the hero's contact pushes, damages or wrecks vehicles, and chooses a shove attack
' when he runs into objects or pedestrians. handleVehicleContact is the contact entry point: it
' filters the entity, asks isEntityAhead whether the car is in front, may hand a fast train to
' derailTrain, pushes the car and ends in damageVehicleAtContact. shoveVehicle uses the same
' pushing rules with a stronger force. On the shove side, checkShoveTargets calls
' scanEntitiesAhead to refill iw, filters the hits against ix, adds them to iv and calls
' startShoveAttack. startShoveAttack then sets the animation fields that isShoveAnimPlaying reads.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

Partial Public Class HULKv
    Inherits Script

    Partial Private Class THulk

        ''' <summary>
        ''' Returns early during a melee move, for the entity being picked up, for anything that is
        ''' not a vehicle and for the hero's own current vehicle. The pushing steps run only when
        ''' both a touch and a forward-grid hit are found, but damage needs only a touch in either
        ''' direction.
        ''' </summary>
        Private Sub handleVehicleContact(ent As Entity)
            Dim touchedByHulk As Boolean
            Dim touchesHulk As Boolean
            If isPerformingMeleeMove() Then Exit Sub
            If Exists(ai_pickupEntTarget) AndAlso ai_pickupEntTarget.Handle = ent.Handle Then Exit Sub
            If Not Exists(ent) OrElse Not isVehicle(ent) OrElse (Exists(currentVeh) AndAlso currentVeh.Handle = ent.Handle) Then Exit Sub
            Dim veh As Vehicle
            veh = ent

            ' Both directions are checked because damage later needs only one of them, while
            ' pushing needs the hero to be the one touching.
            touchedByHulk = hulk.IsTouching(veh)
            touchesHulk = veh.IsTouching(hulk)

            ' A car is pushed only when the hero touches it and it lies in his forward sample grid
            ' from isEntityAhead.
            If touchedByHulk AndAlso isEntityAhead(veh) Then
                Dim force, offset, fallPoint, hulkPos, direction, vehVelocity As Vector3
                ' The same native model check gates the wreck swap in derailTrain; a car faster than 5
                ' that is also in the way knocks the hero down for 2000 ms and is then replaced.
                If Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, veh.Model.Hash) AndAlso veh.Speed > 5 Then
                    ' The velocity is read before derailTrain deletes the carriage, so the
                    ' knockback still uses the train's motion.
                    vehVelocity = veh.Velocity
                    If isVehInTheWay(veh, hulk) Then
                        allowRagdoll(hulk)
                        setPedToRagdoll(hulk, 2000, 2000, 0, True, True, False)
                        hulk.ApplyForce(vehVelocity * 2.0F, Vector3.WorldNorth + Vector3.WorldEast)
                        ' From here on veh may be the newly spawned carriage that derailTrain
                        ' returns, not the entity passed in.
                        veh = derailTrain(veh)
                    End If
                End If
                hulkPos = hulk.Position

                offset = hulkPos - veh.Position
                ' The push magnitude is the hero's speed with a floor of 1, pointed from the hero
                ' to the car. For example, a hero speed of 0.5 gives a magnitude of 1, and a speed
                ' of 6 gives 6.
                force = System.Math.Max(1.0F, velocity.Length) * Vector3.Normalize(veh.Position - hulkPos)
                fallPoint = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, hulkPos.X, hulkPos.Y, hulkPos.Z)
                direction = Vector3.Normalize(veh.Velocity)
                ' A car moving faster than 10 whose heading is more than 90 degrees from the push
                ' direction is moving against the push, so it is stopped dead instead of being
                ' pushed.
                If veh.Velocity.Length > 10.0F AndAlso System.Math.Abs(headingDiff(directionToHeading(direction), directionToHeading(Vector3.Normalize(force)))) > 90 Then
                    veh.Velocity = Vector3.Zero
                    If Not hv Then
                        veh.ApplyForce(Vector3.WorldUp, Vector3.WorldNorth * (-20.0F))
                    End If
                End If
                ' The mass-scaled push is added only while the car is slower than the push
                ' magnitude, so a car that is already moving fast gets no further force.
                If veh.Velocity.Length < force.Length AndAlso Not hv Then
                    veh.ApplyForce(force * CSng(getMassCoef(veh)), Vector3.WorldEast + Vector3.WorldNorth)
                End If
            End If
            If touchedByHulk OrElse touchesHulk Then
                damageVehicleAtContact(veh)
            End If

        End Sub

        ''' <summary>
        ''' Returns the vehicle unchanged unless its model is a train and its handle is not yet in
        ''' BHAAA. Any exception is swallowed, and veh is returned as it stood at that point.
        ''' </summary>
        Private Function derailTrain(veh As Vehicle) As Vehicle
            Try
                If Not Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, veh.Model.Hash) Then Return veh
                If BHAAA.Contains(veh.Handle) Then Return veh
                ' Recording the handle first means a second contact with the same carriage during
                ' this swap returns at once.
                BHAAA.Add(veh.Handle)
                playSoundFromEntity(-1, "EXILE_3_LAND_ON_TRAIN_MASTER", veh, "")
                playSoundFromEntity(-1, "CAR_DROP_WRAP", veh, "")
                playSoundFromEntity(-1, "CRASH", veh, "PAPARAZZO_03A")
                Dim vehModel As Model
                Dim newVeh As Vehicle
                Dim occupant As Ped
                Dim nearVeh As Vehicle
                Dim vehPos, vehVelocity As Vector3
                Dim vehHeading As Double
                Dim customPrimary, customSecondary As Color
                Dim savedColor, otherColor As VehicleColor
                Dim livery As Integer
                Dim occupants As List(Of Ped)
                Dim seats As List(Of VehicleSeat)
                occupants = New List(Of Ped)
                seats = New List(Of VehicleSeat)
                ' Every other train-model vehicle within 100 units of the hero is rebuilt as well,
                ' with the same steps that are later applied to the carriage that was hit.
                For Each nearVeh In World.GetNearbyVehicles(hulk, 100)
                    Try
                        If Exists(nearVeh) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, nearVeh.Model.Hash) AndAlso nearVeh.Handle <> veh.Handle Then
                            vehPos = nearVeh.Position
                            vehHeading = nearVeh.Heading
                            vehModel = nearVeh.Model
                            vehVelocity = nearVeh.Velocity
                            livery = nearVeh.Livery
                            savedColor = nearVeh.PrimaryColor
                            otherColor = nearVeh.SecondaryColor
                            customPrimary = nearVeh.CustomPrimaryColor
                            customSecondary = nearVeh.CustomSecondaryColor

                            occupants.Clear()
                            seats.Clear()

                            ' Occupants are hidden, frozen and moved 5 units down before the
                            ' delete. Their seats are stored in a parallel list in the same order,
                            ' so IndexOf later finds the matching seat.
                            For Each occupant In World.GetNearbyPeds(hulk, 100)
                                Try
                                    If Exists(occupant) AndAlso Exists(occupant.CurrentVehicle) AndAlso occupant.CurrentVehicle.Handle = nearVeh.Handle Then
                                        seats.Add(getPedSeat(occupant))
                                        occupants.Add(occupant)
                                        occupant.Task.ClearAllImmediately()
                                        occupant.FreezePosition = True
                                        occupant.IsVisible = False
                                        occupant.Position += Vector3.WorldDown * 5
                                    End If
                                Catch : End Try
                            Next

                            nearVeh.Detach()
                            nearVeh.Delete()

                            newVeh = World.CreateVehicle(vehModel, vehPos, vehHeading)
                            ' One frame is yielded so the spawned vehicle exists before its paint
                            ' and occupants are set. If the spawn failed, that carriage is skipped
                            ' and its hidden occupants stay frozen.
                            Script.Wait(0)
                            If Not Exists(newVeh) Then Continue For

                            newVeh.Livery = livery
                            newVeh.PrimaryColor = savedColor
                            newVeh.SecondaryColor = otherColor
                            newVeh.CustomPrimaryColor = customPrimary
                            newVeh.CustomSecondaryColor = customSecondary

                            For Each occupant In occupants
                                Try
                                    If Exists(occupant) Then
                                        occupant.FreezePosition = False
                                        occupant.IsVisible = True
                                        ' The saved seat index puts each ped back where it sat,
                                        ' and the ped is then killed in the new carriage.
                                        Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, occupant, newVeh, CInt(seats(occupants.IndexOf(occupant))))
                                        occupant.Kill()
                                    End If
                                Catch : End Try
                            Next

                            newVeh.ApplyForce(Vector3.WorldDown)
                            newVeh.Velocity = vehVelocity
                            playSoundFromEntity(-1, "Crate_Land", newVeh, "FBI_05_SOUNDS")
                            playSoundFromEntity(-1, "CAR_DROP_WRAP", newVeh, "")
                            playSoundFromEntity(-1, "CRASH", newVeh, "PAPARAZZO_03A")

                            ' The replacement's handle is recorded too, so contact with the new
                            ' carriage does not start another swap.
                            BHAAA.Add(newVeh.Handle)

                            Dim effect As New TThrownTrain(newVeh)
                        End If
                    Catch ex As Exception

                    End Try
                Next


                vehModel = veh.Model
                vehPos = veh.Position
                vehHeading = veh.Heading
                vehVelocity = veh.Velocity
                livery = veh.Livery
                livery = veh.Livery
                savedColor = veh.PrimaryColor
                otherColor = veh.SecondaryColor
                customPrimary = veh.CustomPrimaryColor
                customSecondary = veh.CustomSecondaryColor


                occupants.Clear()
                seats.Clear()

                For Each occupant In World.GetNearbyPeds(hulk, 100)
                    Try
                        If Exists(occupant) AndAlso Exists(occupant.CurrentVehicle) AndAlso occupant.CurrentVehicle.Handle = veh.Handle Then
                            seats.Add(getPedSeat(occupant))
                            occupants.Add(occupant)
                            occupant.Task.ClearAllImmediately()
                            occupant.FreezePosition = True
                            occupant.IsVisible = False
                            occupant.Position += Vector3.WorldDown * 5
                        End If
                    Catch : End Try
                Next

                veh.Detach()
                veh.Delete()
                ' Trains are deleted only after the hit carriage and its occupants have been
                ' captured, so the rebuild below uses the saved state.
                Native.Function.Call(Hash.DELETE_ALL_TRAINS)

                ' The new vehicle is assigned to veh, which becomes the return value that
                ' handleVehicleContact continues with.
                veh = World.CreateVehicle(vehModel, vehPos, vehHeading)
                Script.Wait(10)
                If Exists(veh) Then

                    veh.Livery = livery
                    veh.PrimaryColor = savedColor
                    veh.SecondaryColor = otherColor
                    veh.CustomPrimaryColor = customPrimary
                    veh.CustomSecondaryColor = customSecondary

                    For Each occupant In occupants
                        Try
                            If Exists(occupant) Then
                                occupant.FreezePosition = False
                                occupant.IsVisible = True
                                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, occupant, veh, CInt(seats(occupants.IndexOf(occupant))))
                                occupant.Kill()
                            End If
                        Catch : End Try
                    Next

                    veh.ApplyForce(Vector3.WorldDown)
                    veh.Velocity = vehVelocity

                    BHAAA.Add(veh.Handle)

                    Dim effect As New TThrownTrain(veh)
                End If
                ' Random trains are switched off for one frame and then on again after the swap.
                Native.Function.Call(Hash.SET_RANDOM_TRAINS, False)
                Script.Wait(0)
                Native.Function.Call(Hash.SET_RANDOM_TRAINS, True)
            Catch ex As Exception

            End Try

            Return veh
        End Function

        ''' <summary>
        ''' Works like the push in handleVehicleContact but aims one unit above the car and always
        ''' ends in damage. The force is max(10, hero speed) times 5 in that direction. At speed 4
        ''' that is 50, and pushEntity receives 50 × 0.15 = 7.5 times forceScale.
        ''' </summary>
        Private Sub shoveVehicle(veh As Vehicle, Optional forceScale As Double = 1)
            Dim force, hulkPos, fallPoint As Vector3

            hulkPos = hulk.Position
            force = System.Math.Max(10.0F, velocity.Length) * Vector3.Normalize((veh.Position + Vector3.WorldUp) - hulkPos) * 5.0F
            ' The hero's world position is turned into an offset local to the vehicle, so
            ' pushEntity acts at the point where the hero stands.
            fallPoint = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, hulkPos.X, hulkPos.Y, hulkPos.Z)
            Dim direction As Vector3
            direction = Vector3.Normalize(veh.Velocity)
            ' Uses the same opposing-motion test as handleVehicleContact: above speed 10 and more
            ' than 90 degrees off, the car is stopped, and the upward force here is scaled by
            ' mass.
            If veh.Velocity.Length > 10.0F AndAlso System.Math.Abs(headingDiff(directionToHeading(direction), directionToHeading(Vector3.Normalize(force)))) > 90 Then
                veh.Velocity = Vector3.Zero
                veh.ApplyForce(Vector3.WorldUp * CSng(getMassCoef(veh)), Vector3.WorldNorth * (-20.0F))
            Else
                pushEntity(veh, force * 0.15F * CSng(forceScale), fallPoint)
            End If
            damageVehicleAtContact(veh)
        End Sub

        ''' <summary>
        ''' Does nothing when both the car and the hero are at speed 1 or below. The crash sounds
        ''' are limited to once per 500 ms through the timestamp it, while the deformation is
        ''' applied on every call.
        ''' </summary>
        Private Sub damageVehicleAtContact(veh As Vehicle)
            If veh.Velocity.Length <= 1.0F AndAlso velocity.Length <= 1.0F Then Exit Sub
            If Now.Subtract(it).TotalMilliseconds > 500 Then
                playSoundFromEntity(-1, "CAR_DROP_WRAP", veh, "")
                playSoundFromEntity(-1, "CRASH", veh, "PAPARAZZO_03A")
                it = Now()
            End If


            Dim origin, fallPoint As Vector3
            Dim scale As Double
            Dim hit As RaycastResult
            origin = hulk.Position
            ' A capsule of radius 1 centred on the hero, with the hero excluded, finds the nearest
            ' contact point. Without a hit, the hero's own position is used as the damage centre.
            hit = World.RaycastCapsule(hulk.Position, hulk.Position, 1.0F, IntersectOptions.Everything, hulk)
            If hit.DitHitEntity Then
                origin = hit.HitCoords
            End If
            fallPoint = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, origin.X, origin.Y, origin.Z)
            scale = 1.0
            If hit.DitHitEntity Then
                ' A hit more than 0.8 below the hero, as when he lands on a roof, halves both
                ' damage values. For example, a hit 1.0 below gives 200 × 0.5 = 100.
                If hit.HitCoords.Z - hulk.Position.Z < -0.8 Then
                    scale = 0.5
                End If
            End If
            ' The position passed to SET_VEHICLE_DAMAGE is the offset in the vehicle's local
            ' space, not world coordinates.
            Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, veh, fallPoint.X, fallPoint.Y, fallPoint.Z, 200.0 * scale, 200.0 * scale, 1)
        End Sub

        ''' <summary>
        ''' Probes a grid of points one unit in front of the hero: rows at heights -0.45, 0 and
        ''' 0.45, and columns from -0.5 to 0.5 in steps of 0.2. Each point is passed with the hero's
        ''' centre and a value of 2.0 to getTargetedDistEntity. Any probe that returns ent gives
        ''' True at once.
        ''' </summary>
        Private Function isEntityAhead(ent As Entity) As Boolean
            Dim side, height As Double
            Dim found As Entity
            Dim origin, target As Vector3
            Dim isTarget As Boolean
            origin = hulk.GetOffsetInWorldCoords(Vector3.Zero)
            height = -0.45
            Do While height <= 0.45
                side = -0.5
                Do While side <= 0.5
                    target = hulk.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeLeft * CSng(side) + Vector3.RelativeTop * CSng(height))
                    found = getTargetedDistEntity(origin, target, 2.0, hulk, 0)

                    isTarget = Exists(found) AndAlso found.Handle = ent.Handle
                    If isTarget Then Return True
                    side += 0.2
                Loop
                height += 0.45
            Loop
            ' A ped that is not found by the grid still counts as ahead when the vehicle it sits
            ' in is found by the same grid.
            If isPed(ent) AndAlso Exists(CType(ent, Ped).CurrentVehicle) Then
                isTarget = isEntityAhead(CType(ent, Ped).CurrentVehicle)
                If isTarget Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Uses the same grid as isEntityAhead but keeps every entity found, duplicates included,
        ''' in iw. The reach is one unit, or 1.5 units when forward speed is above 5, and 3 is
        ''' passed to getTargetedDistEntity instead of 2.0.
        ''' </summary>
        Private Sub scanEntitiesAhead()
            ' iw is cleared first, so after this call it holds only this scan's hits.
            iw.Clear()

            Dim hPos As Vector3 = hulk.GetOffsetInWorldCoords(Vector3.Zero)
            Dim height As Double
            Dim reach As Double = 1.0
            If forwardVel.Length() > 5.0F Then
                reach = 1.5
            End If
            For height = -0.45 To 0.45 Step 0.45
                For side As Double = -0.5 To 0.5 Step 0.2
                    Dim fwPos As Vector3 = hulk.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(reach) + Vector3.RelativeLeft * CSng(side) + Vector3.RelativeTop * CSng(height))
                    Dim found As Entity = getTargetedDistEntity(hPos, fwPos, 3, hulk, 0)

                    If Exists(found) Then
                        iw.Add(found)
                    End If
                Next
            Next
        End Sub

        Private Sub checkShoveTargets()

            ' No shove check runs within 300 ms of timerIgnoreShove.
            If Now.Subtract(timerIgnoreShove).TotalMilliseconds < 300 Then Exit Sub
            ' Runs when both bMoveUpPressed and bSprintPressed are set, or else only when hb is set.
            If HULKv.bMoveUpPressed AndAlso HULKv.bSprintPressed Then
            ElseIf Not hb Then
                Exit Sub
            End If
            ' The hero must be moving faster than 2 before anything is scanned.
            If velocity.Length <= 2 Then Exit Sub

            scanEntitiesAhead()

            Dim target As Entity
            Dim tracked As TTimedEntity
            Dim found As Boolean = False
            For Each target In iw
                Try
                    ' Vehicles are skipped here, and so is anything whose handle is already in ix.
                    If Not Exists(target) OrElse isRecentlyShoved(target) OrElse isVehicle(target) Then Continue For

                    ' Objects and peds on foot go on, while peds sitting in a vehicle are left
                    ' out.
                    If Not isPed(target) OrElse Not Native.Function.Call(Of Boolean)(Hash.IS_PED_IN_VEHICLE, target) Then
                        Dim targetModel As Model
                        Dim size As Vector3
                        targetModel = target.Model
                        size = targetModel.GetDimensions
                        ' Only models whose bounding-box diagonal is longer than 1 are added to iv
                        ' and can start an attack.
                        If size.Length() > 1.0F Then
                            iv.Add(target)
                            found = True
                        End If
                        tracked = New TTimedEntity(target, 1000)
                    End If
                Catch
                End Try
            Next
            If found Then
                startShoveAttack()
            End If
        End Sub

        ''' <summary>
        ''' Does a linear scan of ix that compares handles, so a re-created entity with a new handle
        ''' is not matched.
        ''' </summary>
        Private Function isRecentlyShoved(ent As Entity) As Boolean
            Dim entry As TTimedEntity
            For Each entry In ix
                If entry.ent.Handle = ent.Handle Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Lifting blocks everything. Otherwise the gates below either run shoveAttackTick(True) or
        ''' pick one of four attacks and set its fields.
        ''' </summary>
        Private Sub startShoveAttack()
            If isLifting() Then Exit Sub

            ' No new attack within 500 ms of je, for a non-player, or while ij is not -1. A fast
            ' hero still gets shoveAttackTick(True).
            If Now.Subtract(je).TotalMilliseconds < 500 OrElse Not bPlayer OrElse ij <> -1 Then
                If forwardVel.Length() > 5 Then
                    shoveAttackTick(True)
                End If
                Exit Sub
            End If
            ' Selection runs only while jf is clear, and jf is set at the end, so later calls keep
            ' the attack already chosen while it stays set.
            If Not jf Then
                Dim attack As Integer
                ' Next(0, 14) returns 0 through 13. Values 0-3 pick the hook, 4-6 shove_var_c,
                ' 7-11 running_shove and 12-13 the kick.
                attack = mRandom.Next(0, 14)
                If forwardVel.Length > 7 Then
                    ' Above forward speed 7 the roll is capped at 11, so the kick cannot be
                    ' picked. For example, a roll of 13 becomes 11, which selects running_shove.
                    attack = System.Math.Min(11, attack)
                End If
                jh = False
                If attack <= 3 Then
                    iy = "plyr_stealth_kill_unarmed_hook_r"
                    iz = C60A1
                    jb = 0.2
                    jc = 0.255
                    jd = 0.3
                    BA0AA = 1.25
                    ja = Vector3.RelativeLeft + Vector3.RelativeFront
                ElseIf attack <= 6 Then
                    iy = "shove_var_c"
                    iz = B60AA
                    jb = 0.06
                    jc = 0.15
                    jd = 0.21
                    BA0AA = 2
                    ja = Vector3.RelativeFront
                ElseIf attack <= 11 Then
                    iy = "running_shove"
                    iz = dc
                    jb = 0.06
                    jc = 0.21
                    jd = 0.34
                    BA0AA = 1.4
                    ja = Vector3.RelativeFront
                ElseIf attack <= 14 Then
                    iy = "kick_close_a"
                    iz = dc
                    jb = 0.11
                    jc = 0.21
                    jd = 0.33
                    BA0AA = 1.2
                    ' Only the kick sets jh; every other branch leaves it False from the reset
                    ' above.
                    jh = True
                    ja = Vector3.RelativeFront
                End If
                jf = True
            End If
        End Sub

        ''' <summary>
        ''' Reports whether the hero is playing clip iy from the dictionary of iz, with 1 as the
        ''' last argument, so it follows whichever attack startShoveAttack picked last.
        ''' </summary>
        Private Function isShoveAnimPlaying() As Boolean
            Return anim_isPlayingPedAnim(hulk, iz.dict, iy, 1)
        End Function


    End Class

End Class
