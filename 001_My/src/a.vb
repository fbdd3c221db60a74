Imports GTA.Math
Imports GTA

Partial Public Class HULKv
    Inherits Script

    Private Partial Class a

        Public hulk As Ped
        Private fp As Entity
        Private gn As Boolean

        Public alive As Boolean
        Public isRagdoll As Boolean
        Public isGettingUp, isGettingIntoVeh As Boolean
        Public currentVeh As Vehicle
        Public velocity, forwardVel As Vector3

        Private ij As Integer

        Private iv As List(Of Entity)
        Private iy As String
        Private iz As THelper.TAnimDict

        Private ja As Vector3

        Private jb, jc, jd, BA0AA As Double
        Private CA0A1 As Boolean
        Private je As Date, jf As Boolean, jg As Date
        Private jh As Boolean

        Private Shared gy As Date

        Private Shared ji As List(Of i)

        Private Sub mc(Optional ByVal force As Boolean = False)
            Dim GM As Double
            If force OrElse THelper.anim_isPlayingPedAnim(hulk, iz.dict, iy, jd) OrElse isLifting() Then

                Dim b As Boolean = isLifting() OrElse force OrElse (ij = -1)

                CA0A1 = True : je = Now
                If Not b Then
                    THelper.anim_setAnimSpeed(hulk, iz.dict, iy, BA0AA * 1.25)
                    GM = THelper.anim_getAnimTime(hulk, iz.dict, iy)
                    ' Jumps the animation forward to jb so the strike never plays its slow early
                    ' part.
                    If GM < jb Then THelper.anim_setAnimTime(hulk, iz.dict, iy, jb)
                End If

                Dim e As Double = 1.0#
                ' Forced or lifting hits throw objects and vehicles at a tenth of the usual
                ' strength.
                If b Then e = 0.1#

                Dim c As Double = jc
                If forwardVel.Length > 2 Then c *= 0.2
                ' Slow threshold e.g. jc 0.5 drops to 0.1 when moving faster than 2, so hits land
                ' earlier in the strike; b skips the timing check entirely.
                If (GM > c) OrElse b Then

                    For Each l As Entity In iv

                        ' A failing entity is skipped so the rest of the list still gets hit.
                        Try
                            If THelper.Exists(fp) AndAlso (fp.Handle = l.Handle) Then Continue For

                            If THelper.isPed(l) Then
                                Dim r As Ped = l
                                Dim o As Vector3 = Vector3.Normalize(forwardVel) + Vector3.Normalize(hulk.GetOffsetInWorldCoords(ja) - hulk.Position)
                                ' Speed 10 gives 1.0 and a ragdoll of 2000 ms; below speed 3 it
                                ' stays at 0.3.
                                Dim p As Double = Math.Max(3.0F, velocity.Length) * 0.1#

                                ' Detached first so the ragdoll and velocity below act on the ped
                                ' itself.
                                If l.IsAttached Then l.Detach()

                                THelper.setPedToRagdoll(r, p * 2000, 2000, p, True, True, False)

                                ' Blast sits half a metre from the ped on the side facing the
                                ' hulk.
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
                                THelper.damagePed(l, 25 * THelper.targetDamCoef(l), 1)
                                Continue For
                            End If

                            If THelper.isObject(l) Then
                                md(l, ((l.Position + (Vector3.WorldUp * 0.5F)) - hulk.Position) * 10.0F * CSng(e), Vector3.WorldNorth + Vector3.WorldEast)
                                Continue For
                            End If

                            If THelper.isVehicle(l) Then
                                lw(l, 1.5 * e)

                                THelper.playSoundFromEntity(-1, "CAR_DROP_WRAP", l, "")
                                THelper.playSoundFromEntity(-1, "CRASH", l, "PAPARAZZO_03A")
                            End If

                        Catch : End Try

                    Next
                    ' Emptying the list after one pass means each gathered entity is hit only once
                    ' per strike.
                    iv.Clear()
                End If

            Else
                ' CA0A1 makes the animation clear and list reset run once per strike, not every
                ' tick.
                If CA0A1 Then CA0A1 = False : Me.hulk.Task.ClearAnimation(Me.iz.dict, Me.iy) : Me.iv.Clear()

                If jf Then
                    jf = Not mb() AndAlso Not isRagdoll
                    If jf Then
                        ' The held attack is replayed at most every 200 ms.
                        If Now.Subtract(jg).TotalMilliseconds > 200 Then
                            jg = Now
                            ' Upper-body play with rotation lets the hulk keep moving at speed.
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

        Private Sub md(ByVal ent As Entity, ByVal vel As Vector3, ByVal offset As Vector3)
            ' Entities already in ji or held as fp are not thrown again.
            For Each c As i In ji
                If c.obj.Handle = ent.Handle Then Exit Sub
            Next
            If THelper.Exists(ent) AndAlso THelper.Exists(fp) AndAlso (fp.Handle = ent.Handle) Then Exit Sub
            Dim d As i = New i(ent, vel, offset)
        End Sub

        ''' <summary>
        ''' True only when alive and in none of these states.
        ''' </summary>
        Private Function [me]() As Boolean
            Return alive AndAlso Not (isGettingUp OrElse isGettingIntoVeh OrElse isRagdoll OrElse THelper.Exists(currentVeh) OrElse
                gn)
        End Function


    End Class

End Class
