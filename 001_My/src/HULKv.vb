Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class HULKv
    Inherits Script
    Dim cc As String = "HULK script mod v1.1 by PelriRia"
    Dim cd As String = "HULKV"
    Dim ce As String = "xxxxxxxxxx"
    Dim cf As String = ""
    Shared cg As System.Random
    Public mMenu As TMenu

    Private ch As CustomIniFile

    Private Shared ck As Int16 = 5
    Shared cn As Boolean = False
    Shared co As Integer = 5000
    Shared cp As Integer = 5000
    Shared cq As Boolean = False

    Shared cr As Integer = 25

    Private ci As Date = Now
    Private cj As Keys = Keys.N
    Private B40AA As Keys = Keys.LControlKey
    Private Shared C40A1 As CustomIniFile

    Private cl As Boolean = True
    Private cm As Date

    Shared cu As String = "u_m_y_babyd"
    Private cs As Keys = Keys.None
    Private ct As Keys = Keys.None

    Private B50AA As Keys = Keys.T
    Private C50A1 As Keys = Keys.E


    Partial Private Class THulk

        Public bPlayer As Boolean

        Public bPowersOn As Boolean
        Private fe As Boolean

        Private B7AAA As Prop

        Dim C7AA1 As THelper.T3DSoundPlayer
        Private ff As Double
        Private fg As Blip
        Public shoutSoundList As New List(Of String)
        Public attackSoundList As New List(Of String)
        Dim fj As List(Of Integer)

        Private fk As Entity
        Private fl As Blip

        Private fm As Date
        Private fn As Date
        Private fo As Date
        Private B8AAA As Boolean

        Private C8AA1 As Date

        Private fq As THitTargetType
        Private fr As Integer
        Private fs As Boolean
        Private ft As Vector3
        Private fu As Date
        Private fv As Date
        Private fw As Integer
        Private fx As Boolean
        Private fy As Date
        Private B9AAA As Integer
        Private C9AA1 As Date
        Private fz As Integer
        Private ga As Boolean
        Private gb As Date
        Private gc As Vector3
        Private gd As Boolean
        Private ge As Integer
        Private gf As Date
        Private gg As Integer
        Private gh As Int16
        Private gi As Boolean
        Private BBAAA As Vector3
        Private CBAA1 As Date
        Dim gj As New List(Of Integer)
        Public movementAnimset As String
        Public bUsingCustomModelProps As Boolean
        Dim gk As New List(Of TCustomHulkPropModel)
        Private gl As Boolean

        Private gm As Date
        Public madAmount As Double

        Private go As THelper.T3DSoundPlayer

        Private gp As String

        Dim gq As Double
        Private gr As Bone

        Public inAir As Boolean
        Public inWater As Boolean
        Public inAirAux As Boolean
        Public groundPos As Vector3
        Private gs As Entity
        Private BCAAA As Vector3
        Private CCAA1 As Vector3
        Private gt As Boolean
        Public timerAttacking As Date
        Private gu As Date
        Private gv As Double
        Private gw As Integer
        Private gx As New List(Of Ped)
        Private gz As Date
        Private ha As Int16
        Private hb As Boolean
        Private hc As Double
        Public timerIgnoreLift As Date

        Public baseball As Prop
        Private BDAAA As Vector3

        Dim CDAA1 As Boolean
        Private hd As Vehicle
        Private he As String

        Private hf As Double
        Private hg As Double

        Private hh As Double
        Private hi As Double
        Private hj As Vector3
        Private hk As Double
        Private hl As Double

        Private hm As Boolean

        Private BEAAA As New List(Of String)

        Private CEAA1 As Date
        Private hn As Boolean

        Public entLifted As Entity

        Private ho As Int16
        Private hp As Int16
        Private hq As Boolean
        Private hr As Boolean

        Private hs As Vector3
        Private ht As Double
        Private hu As Double
        Private hv As Boolean
        Private hw As Date
        Private BFAAA As Date

        Dim CFAA1 As THelper.TAnimDict
        Private hx As String
        Private hy As Double
        Private hz As Double

        Private ia As Double
        Private ib As Double
        Public liftedEntIsped As Boolean
        Public bLiftEnt_IsProp As Boolean
        Public bLiftEnt_IsLampPole As Boolean

        Public bLiftEnt_IsProToLift As Boolean
        Private ic As Vector3

        Private id As Vector3
        Private ie As Int16
        Private ig As Entity
        Private ih As Date
        Dim BGAAA As New List(Of Integer)
        Public handObject As Vehicle
        Private ik As Date
        Public timerChargingThunderClap As Date
        Public timerNotChargingThunderClap As Date
        Private il As Double
        Private im As Int16

        Dim io As New List(Of Entity)
        Dim ip As New List(Of TMeleeAttack)
        Dim iq As New List(Of TMeleeAttack)


        Private ir As Entity
        Private it As Date
        Dim BHAAA As New List(Of Integer)
        Dim iw As New List(Of Entity)
        Public timerIgnoreShove As Date

        Private jj As Double
        Private jk As Double

        Private jl As Boolean
        Private jm As Date
        Private jn As Date
        Private B00AA As Date
        Private C00A1 As Double
        Private jo As Boolean

        Private jp As String
        Private jq As THelper.TAnimDict

        Private jr As Double
        Private js As Double

        Private jt As Double
        Private ju As Double

        Private jv As Double
        Private jw As Double
        Private jx As Double

        Private B10AA As Double
        Private C10A1 As Double

        Private jy As Int16
        Private jz As Date
        Private ka As Boolean

        Private kb As Int32

        Private kc As Boolean

        Private kd As Int32
        Private ke As Date
        Private kf As Boolean

        Private kg As Vector3

        Private kh As Double

        Private B20AA As Boolean

        Private C20A1 As Date

        Private ki As Date
        Private kj As Date
        Private kk As Boolean

    End Class


    Shared B60AA As THelper.TAnimDict
    Shared C60A1 As THelper.TAnimDict
    Shared B70AA As THulk = Nothing
    Shared C70A1 As New List(Of THulk)
    Shared cv As Model
    Shared cw As Model
    Shared cx As Model
    Shared cz As THelper.TAnimDict
    Shared da As THelper.TAnimDict
    Shared db As THelper.TAnimDict
    Shared dc As THelper.TAnimDict
    Shared dd As THelper.TAnimDict
    Shared de As THelper.TAnimDict
    Shared df As THelper.TAnimDict
    Shared dg As THelper.TAnimDict
    Shared dh As THelper.TAnimDict
    Shared di As THelper.TAnimDict
    Shared dj As THelper.TAnimDict
    Shared dk As THelper.TAnimDict
    Shared dl As THelper.TAnimDict
    Shared dm As THelper.TAnimDict
    Shared dn As THelper.TAnimDict

    Shared ds As Date


    Shared cy As New List(Of Model)

    Public Sub New()
        ' The tick interval doubles as the step for the dz counter, so dz advances by 5 each tick,
        ' and the dz Mod checks below are written against that step.
        Interval = ck
        cl = True
        cm = Now
    End Sub

    Private Sub eq()
        ' Checked at most once a second. The INI key is cleared before the menu reopens, so one
        ' request opens the menu once and is not repeated every second.
        If Now.Subtract(ci).TotalMilliseconds > 1000 Then
            ci = Now
            If ch.settingsGetString("menu", "display", "", True) = THelper.getScriptname() Then
                ch.WriteINI("menu", "display", "")
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs setup once, 200 ms after start, and returns False until then.
    ''' </summary>
    Private Function er() As Boolean
        If cl Then
            If Now.Subtract(cm).TotalMilliseconds < 200 Then
                Return False
            End If
            cl = False

            cg = New System.Random(Now.Millisecond)
            ch = New CustomIniFile(".\scripts\FenvoVia.ini")
            cj = ch.settingsGetKey("hkShowMenu", "hotkeys", cj, True)
            B40AA = ch.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", B40AA, True)

            Dim scriptStartedIndicator As New System.IO.StreamWriter(".\Scripts\" & THelper.getScriptname() & ".qualanix")
            scriptStartedIndicator.Write(cc)
            scriptStartedIndicator.Close()

            C40A1 = New CustomIniFile("")
            cs = C40A1.settingsGetKey("hkToggle", "hotkeys", cs, True)
            ct = C40A1.settingsGetKey("hkToggleKeyTwo", "hotkeys", ct, True)
            B50AA = C40A1.settingsGetKey("hkThunderClap", "hotkeys", B50AA, True)
            C50A1 = C40A1.settingsGetKey("hkLift", "hotkeys", C50A1, True)
            co = C40A1.settingsGetInt32("playerHulkHealth", "general", co, True)
            cp = C40A1.settingsGetInt32("enemyHulkHealth", "general", cp, True)
            cn = C40A1.settingsGetString("bImpactsLeavePropsAlone", "general", If(cn, "1", "0"), True) = "1"
            cq = C40A1.settingsGetString("bNoArmyVehicles", "general", If(cq, "1", "0"), True) = "1"
            Dim defaultModel As String = cu
            cu = C40A1.settingsGetString("hulkModel", "general", cu, True)
            dy = C40A1.settingsGetString("bPlayerCustomProps", "general", If(dy, "1", "0"), True) = "1"
            B80AA = C40A1.settingsGetString("bEnemyCustomProps", "general", If(B80AA, "1", "0"), True) = "1"

            ' An empty hulkModel keeps the player's own character; enemies then use the default.
            cv = New Model(If(cu = "", defaultModel, cu))
            cy.Add(New Model("s_m_y_marine_01"))
            cy.Add(New Model("s_m_y_marine_03"))
            cy.Add(New Model("s_m_m_marine_01"))
            dq.Add(New Model("prop_streetlight_01").Hash)
            dq.Add(New Model("prop_streetlight_03").Hash)
            dq.Add(New Model("prop_traffic_01a").Hash)
            liftPropHashList_Add(New Model("prop_dumpster_01a").Hash, New Vector3(1.2, 0, 0), New Vector3(0, 90, 0))
            liftPropHashList_Add(New Model("prop_dumpster_02a").Hash, New Vector3(1.2, 0, 0), New Vector3(0, 90, 0))

            ' du holds the support troops, dv the enemy hulks.
            du = World.AddRelationshipGroup("HULKV_TROOPS")
            dv = World.AddRelationshipGroup("HULKV_HULKS")
            World.SetRelationshipBetweenGroups(Relationship.Hate, du, dv)
            World.SetRelationshipBetweenGroups(Relationship.Hate, dv, du)

            ep = THelper.getHashKey("WEAPON_PISTOL")
            ev()

            ' Item names must match the branches in Form_KeyDown.
            mMenu = New TMenu(cc)
            mMenu.addItem("toggle", "Toggle HULK powers", "", -1)
            mMenu.addItem("spawn", "Spawn enemy HULK", "", -1)
            mMenu.addItem("model", "HULK model: ", es(), -1)
            mMenu.addItem("close", "Close", "", -1)
        End If
        Return True
    End Function

    Shared dp As Boolean = True

    Private Function es()
        If cu <> "" Then
            Return cu
        Else
            Return "Player char."
        End If
    End Function
    Private Sub et()
        Native.Function.Call(CType(&HD465A8599DFF6814UL, Hash), Game.Player, True)
        ' Wanted escalation restarts from the current wanted level. Clearing eb keeps a target
        ' picked in the old state from being carried over.
        dt = Game.Player.WantedLevel
        eb = Nothing
        GameplayCamera.StopShaking()
        Try
            ' The powers are swapped while the screen is faded out. If that throws, the Catch
            ' shows the message and fades the screen back in.
            Game.FadeScreenOut(500)
            Wait(500)
            If B70AA IsNot Nothing Then
                B70AA.disablePowers()
                B70AA = Nothing
                UI.ShowSubtitle("HULK powers OFF")
            Else
                B70AA = New THulk(Game.Player.Character)
                UI.ShowSubtitle("HULK powers ON")
            End If
            Wait(300)
            Game.FadeScreenIn(500)
            If B70AA IsNot Nothing Then
                B70AA.shout()
            End If
        Catch ex As Exception
            UI.ShowSubtitle("Error: " & ex.Message)
            Game.FadeScreenIn(500)
        End Try
    End Sub
    Private Sub eu()
        Dim Hulk As THulk = New THulk(Nothing)
        UI.ShowSubtitle("Hulk enemy created!")
    End Sub
    Public Sub Form_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    End Sub
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' With no second key set, the first key alone is enough.
        If e.KeyCode = cj Then
            If B40AA = Keys.None OrElse THelper._iskeyPressed(B40AA) Then
                If mMenu.bMenuOn Then mMenu.closeMenu() Else mMenu.showMenu()
            End If
        End If
        If e.KeyCode = cs Then
            If ct = Keys.None OrElse THelper._iskeyPressed(ct) Then
                et()
            End If
        End If

        ' Keys pressed while the menu reads typed input are not passed on to mMenu.keyDown.
        If mMenu.userInputInProgress() Then
            Return
        End If
        If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            If mMenu.selectedItem().name = "toggle" Then
                et()
                mMenu.closeMenu()
            ElseIf mMenu.selectedItem().name = "spawn" Then
                eu()
            ElseIf mMenu.selectedItem().name = "model" Then
                mMenu.selectedItem().value = es()
            End If
        End If
    End Sub
    Private Sub ev()
        Native.Function.Call(CType(&HD3BD40951412FEF6UL, Hash), "move_m@fat@a")
        Native.Function.Call(Hash.REQUEST_ANIM_SET, "move_m@fat@a")
        cz = New THelper.TAnimDict("skydive@base")
        cz.request()
        da = New THelper.TAnimDict("skydive@parachute@")
        da.request()
        db = New THelper.TAnimDict("dead@fall")
        db.request()
        dc = New THelper.TAnimDict("melee@knife@streamed_core")
        dc.request()
        dd = New THelper.TAnimDict("melee@knife@streamed_variations")
        dd.request()
        B60AA = New THelper.TAnimDict("reaction@shove")
        B60AA.request()
        C60A1 = New THelper.TAnimDict("melee@unarmed@streamed_variations")
        C60A1.request()
        de = New THelper.TAnimDict("melee@large_wpn@streamed_core")
        de.request()
        df = New THelper.TAnimDict("veh@common@motorbike@high@ps")
        df.request()
        dg = New THelper.TAnimDict("special_ped@bill@monologue_2@monologue_2d")
        dg.request()
        dh = New THelper.TAnimDict("misssolomon_5@bedroom")
        dh.request()
        di = New THelper.TAnimDict("veh@common@motorbike@low@ds")
        di.request()
        dj = New THelper.TAnimDict("random@domestic")
        dj.request()
        dk = New THelper.TAnimDict("weapons@projectile@grenade_str")
        dk.request()
        dl = New THelper.TAnimDict("weapons@projectile@")
        dl.request()
        dm = New THelper.TAnimDict("get_up@directional@movement@from_knees@standard")
        dm.request()
        dn = New THelper.TAnimDict("melee@large_wpn@streamed_core")
        dn.request()


    End Sub



    Shared dq As New List(Of Integer)


    Shared dr As New List(Of TLiftProp)


    ''' <summary>
    ''' This is a linear search and the first match wins. liftPropHashList_Add does not check for
    ''' duplicates, so a later entry for the same hash is never returned.
    ''' </summary>
    Shared Function liftPropHashList_Contains(hash As Integer) As Boolean
        For Each p In dr
            If p.hash = hash Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns Nothing when the model is not listed. ent must not be Nothing, because its Model is
    ''' read.
    ''' </summary>
    Shared Function getLiftPropData(ent As Entity) As TLiftProp
        For Each p In dr
            If p.hash = ent.Model.Hash Then
                Return p
            End If
        Next
        Return Nothing
    End Function
    Shared Sub liftPropHashList_Add(pHash As Integer, Optional pOffset As Vector3 = Nothing, Optional pRotation As Vector3 = Nothing)
        Dim p = New TLiftProp(pHash, pOffset, pRotation)
        dr.Add(p)
    End Sub

    Shared dt As Double = 0

    ''' <summary>
    ''' True for 100 ms after the last look-behind press (ds is set in the tick). While it holds,
    ''' the target marker and the target scan are suppressed.
    ''' </summary>
    Private Shared Function ew() As Boolean
        Return Now.Subtract(ds).TotalMilliseconds < 100
    End Function
    Private Shared Sub B5AAA(pedHandle As Integer)
        ' Only the player's powered ped raises the response. At most one law ped is counted per
        ' call: the Exit Sub stops after the first living cop, army or SWAT ped within 50.
        If B70AA IsNot Nothing AndAlso B70AA.hulk.Handle = pedHandle Then
            Dim blnTriggered As Boolean = False
            For Each ped In World.GetNearbyPeds(Game.Player.Character, 50)
                ' A ped that vanishes mid-scan throws. The error is swallowed so the remaining
                ' peds are still checked.
                Try
                    If THelper.Exists(ped) AndAlso ped.IsAlive Then

                        Select Case THelper.GetPedType(ped)
                            Case THelper.pedType.Cop, THelper.pedType.Army, THelper.pedType.SWAT


                                ' The wanted level is the ceiling of dt and is only ever raised.
                                ' Example: at wanted 2, dt goes from 2.0 to 2.1, so the level
                                ' becomes 3 on the first sighting. dt stops growing once it
                                ' reaches 6.
                                If dt < 6.0 Then dt += 0.1
                                If System.Math.Ceiling(dt) > Game.Player.WantedLevel Then
                                    Game.Player.WantedLevel = CInt(System.Math.Ceiling(dt))
                                End If
                                Exit Sub
                            Case Else

                        End Select
                    End If
                Catch

                End Try
            Next

        End If
    End Sub

    Private Sub C5AA1()
        If THelper.isButtonPressed(THelper.controls.INPUT_JUMP) Then
            B70AA.jump(Vector3.Zero, eb, THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY))
        End If

    End Sub
    Shared du As Integer
    Shared dv As Integer
    Shared dw As Boolean = False
    Shared dx As Boolean = False
    Shared dy As Boolean = False
    Dim dz As Int16 = 0
    Dim ea As Vector3
    Shared B80AA As Boolean = False
    Dim eb As Entity = Nothing
    Dim ec As Entity = Nothing
    Dim eh As Double = 1
    Dim ei As Double = 0.01
    Shared ed As Boolean = False
    Shared ee As Boolean = False
    Shared ef As Boolean = False
    Shared eg As Boolean = False

    Private Sub ex()
        If ew() Then Exit Sub

        ' Far end of the 75-unit targeting ray used by ey. ex runs before ey in the tick, so ey
        ' sees this tick's camera.
        ea = GameplayCamera.Position + THelper.RotationToDirection(GameplayCamera.Rotation) * 75
        If THelper.Exists(eb) Then
            Dim eDist As Double = eb.Position.DistanceTo(GameplayCamera.Position)
            ' The marker size scales with camera distance, clamped to 0.1..1. Examples: 4 m gives
            ' 0.1, 20 m gives 0.5, and 40 m or more gives 1.
            Dim radius As Double = System.Math.Max(0.1, System.Math.Min(1, eDist * 0.025))

            Dim radiusVect As New Vector3(1, 1, 1)
            radiusVect = radiusVect * radius

            Dim dimensions As Vector3 = eb.Model.GetDimensions()
            Dim pos As Vector3 = eb.Position
            If eb.Model.IsPed Then
                ' For peds the marker sits 0.5 above a bone position rather than above the model's
                ' full height.
                dimensions.Z = 0.5

                pos = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, eb, 31086, 0, 0, 0)
            End If

            World.DrawMarker(MarkerType.UpsideDownCone, pos + Vector3.WorldUp * dimensions.Z, THelper.RotationToDirection(GameplayCamera.Rotation), Vector3.Zero, radiusVect, Drawing.Color.FromArgb(150, 200, 0, 0))
        End If

    End Sub

    Private Shared B90AA As Double = 0
    Private Shared C90A1 As Double = 0

    Private Shared ek As Double = -2
    Private Shared el As Double = 2

    Private Sub ey()
        ' The scan runs only when dz is a multiple of 100, which is every 20th tick.
        If dz Mod 100 <> 0 Then Exit Sub

        If ew() Then
            eb = Nothing
            ec = Nothing
            Exit Sub
        End If

        If Not B70AA.inAir Then
            ' The lifted entity and the hand object are excluded, so neither can become the next
            ' target.
            Dim exclList As List(Of Integer) = New List(Of Integer)
            If THelper.Exists(B70AA.entLifted) Then
                exclList.Add(B70AA.entLifted.Handle)
            End If
            If THelper.Exists(B70AA.handObject) Then
                exclList.Add(B70AA.handObject.Handle)
            End If

            eb = THelper.getTargetedDistEntity(GameplayCamera.Position, ea, 75, Game.Player.Character, 0)

            Dim vectDir As Vector3 = GameplayCamera.Direction
            ' The direction is flattened but not renormalised, so the forward offset shrinks as
            ' the camera pitches. Looking 60° down, the 0.4 offset becomes 0.2.
            vectDir.Z = 0
            Dim pos As Vector3 = Game.Player.Character.Position + vectDir * 0.4 + Vector3.WorldUp * 0.2

            ' A zero-length capsule of radius 0.5 just ahead of the character finds a close
            ' object. When present, ec wins over eb at lift time.
            Dim res As RaycastResult = World.RaycastCapsule(pos, pos, 0.5, IntersectOptions.Everything, Game.Player.Character)

            ec = Nothing
            If res.DitHitEntity Then ec = res.HitEntity


            If THelper.Exists(eb) Then
                Dim isCachegObj As Boolean = False
                For Each h As Integer In exclList
                    If h = eb.Handle Then
                        isCachegObj = True
                        Exit For
                    End If
                Next
                ' A ray hit that is nearer the camera than the character lies between them, so it
                ' is dropped.
                If isCachegObj OrElse (eb.Position.DistanceTo(GameplayCamera.Position) < eb.Position.DistanceTo(Game.Player.Character.Position)) Then
                    eb = Nothing
                End If
            End If


            If (Not THelper.Exists(eb)) Then
                THelper.reloadEntitiesAround(Game.Player.Character, 35, True, False)
                ' Fallback: a short 3-unit search around the character, using the same exclusions.
                eb = THelper.getTargetedEntity(Nothing, 3, True, True, True, exclList)
            End If
        Else
            eb = Nothing
            ec = Nothing
        End If

    End Sub

    Private Sub ez()

        ' em is true in first-person view. In that case the lift camera is dropped at once instead
        ' of eased out.
        If em Then
            fa(True)
        Else
            If Not Native.Function.Call(Of Boolean)(Hash.DOES_CAM_EXIST, ej) Then
                ' Creation only; rendering starts on the next call.
                ej = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, GameplayCamera.FieldOfView)
            Else
                ' Each tick closes 10% of the gap to the target offsets. From 0 toward -2: -0.2,
                ' -0.38, -0.54 ...
                B90AA += (ek - B90AA) * 0.1
                C90A1 += (el - C90A1) * 0.1
                fb()
            End If
        End If

    End Sub

    Shared ej As Camera = Nothing

    Private Shared Sub fa(force As Boolean)
        ' Each tick decays both offsets by 10%. From 0.9 it takes about 43 ticks to reach 0.01 and
        ' release the camera.
        B90AA += B90AA * -1 * 0.1
        C90A1 += C90A1 * -1 * 0.1
        Try
            If force OrElse (B90AA <= 0.01 AndAlso C90A1 <= 0.01) Then
                If Native.Function.Call(Of Boolean)(Hash.DOES_CAM_EXIST, ej) Then
                    World.RenderingCamera = Nothing
                    ej.Destroy()
                    ej = Nothing
                End If
            Else
                fb()
            End If
        Catch
        End Try
    End Sub

    Private Shared Sub fb()
        World.RenderingCamera = ej
        If ej.IsActive Then
            ' B90AA moves along the view direction, so a negative value places the camera behind.
            ' C90A1 raises it.
            ej.Position = GameplayCamera.Position + GameplayCamera.Direction * B90AA + Vector3.WorldUp * C90A1
            ej.Rotation = GameplayCamera.Rotation
        End If
    End Sub

    Private Sub fc()
        If C70A1.Count > 0 Then
            If en Is Nothing Then
                ' Created here, positioned from the next call on, and destroyed once no enemies
                ' remain.
                en = World.CreateCamera(GameplayCamera.Position, C70A1(0).hulk.Position, 50)
            Else
                World.RenderingCamera = en
                If en.IsActive Then
                    en.Position = C70A1(0).hulk.GetOffsetInWorldCoords(Vector3.RelativeBack * 5 + Vector3.RelativeTop * 1)
                    en.Rotation = C70A1(0).hulk.Rotation
                End If

            End If

        Else
            If Not en Is Nothing Then

                World.RenderingCamera = Nothing
                en.Destroy()
                en = Nothing
            End If
        End If
    End Sub

    Private Sub fd(sender As Object, e As EventArgs) Handles Me.Tick

        If Not er() Then Exit Sub

        eq()

        mMenu.menuTick()
        THelper.heavyCarsTick(ck)
        dz += ck
        ' dz is an Int16, kept small by this reset. The first-person check (view mode 4) is
        ' refreshed once per cycle, not every tick.
        If dz > 1000 Then
            dz = 0
            em = Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE) = 4
        End If
        THelper.avoidRagdollTick()

        If B70AA IsNot Nothing Then
            C5AA1()

            If dz Mod 500 = 0 Then
                If Game.Player.WantedLevel = 0 Then
                    If THelper.getHeavyCarsList(Game.Player.Character).Count > 0 Then
                    End If
                End If
            End If

            ' AndAlso order matters: entLifted is read only after isLifting passes. Peds and lamp
            ' poles never get the shoulder camera.
            If B70AA.isLifting AndAlso Not B70AA.bLiftEnt_IsLampPole AndAlso Not B70AA.liftedEntIsped AndAlso B70AA.entLifted.IsAttached Then

                Dim mDimensions As Vector3 = B70AA.entLifted.Model.GetDimensions
                ' The camera sits behind and above in proportion to the load. Example: a body 4.5
                ' long and 1.5 high gives ek -2.25 and el 0.9.
                el = mDimensions.Z * 0.6
                ek = mDimensions.Y * -0.5

                ez()
            Else
                fa(False)
            End If


        End If

        ' Iterating backwards keeps the loop valid if an entry is removed during its own update.
        For n As Integer = C70A1.Count - 1 To 0 Step -1
            C70A1(n).htick()
        Next

        If THelper.isButtonPressed(THelper.controls.INPUT_LOOK_BEHIND) Then
            ds = Now
        End If

        If B70AA IsNot Nothing AndAlso B70AA.bPowersOn Then
            ed = THelper.isButtonPressed(THelper.controls.INPUT_AIM)
            ef = THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY)
            ee = THelper.isButtonPressed(THelper.controls.INPUT_SPRINT)

            ' AndAlso binds tighter than OrElse, so this reads: attack, or (controller and
            ' reload). The same holds for the two tests below.
            eg = THelper.isButtonPressed(THelper.controls.INPUT_ATTACK) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_RELOAD)
            If eg Then
                B70AA.timerAttacking = Now
                B70AA.meleeAttack(eb, 1, False)
            End If

            If THelper._iskeyPressed(B50AA) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_COVER) Then
                B70AA.thunderClapStart()
            Else
                B70AA.performThunderClap(B70AA.timerChargingThunderClap)
                ' The timer is reset on every tick the key is up. At release it therefore holds
                ' the moment the press began, so the charge equals the time held.
                B70AA.timerChargingThunderClap = Now
            End If

            If THelper._iskeyPressed(C50A1) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_AIM) Then
                B70AA.timerIgnoreShove = Now
                ' For 500 ms after the baseball is discarded, targets are cleared, so the same
                ' press cannot immediately lift something.
                If Now.Subtract(B70AA.timerIgnoreLift).TotalMilliseconds < 500 Then
                    eb = Nothing
                    ec = Nothing
                Else
                    If THelper.Exists(ec) Then
                        B70AA.liftEntity(ec)
                    Else
                        If THelper.Exists(eb) Then
                            B70AA.liftEntity(eb)
                        Else
                            If THelper.Exists(B70AA.baseball) Then
                                B70AA.discardBaseball()
                                B70AA.timerIgnoreLift = Now
                            End If
                        End If
                    End If
                End If

            End If

            ex()

            ey()

            If dz Mod 500 = 0 Then
                ' Every 500 dz units, a wanted level of 1 is raised to 2.
                If Game.Player.WantedLevel = 1 Then Game.Player.WantedLevel = 2
                Native.Function.Call(CType(&HD465A8599DFF6814UL, Hash), Game.Player, False)
            End If
        Else
            eb = Nothing
        End If

        ' Each victim's error is swallowed so one failure does not stop the others. Finished
        ' victims are removed afterwards by clearDoneVictims.
        For m As Integer = eo.Count - 1 To 0 Step -1
            Try
                eo(m).tick()
            Catch

            End Try
        Next

        THelper.update3DSoundPos(Game.Player.Character.Position)
        THelper.clearDoneVictims(eo)

    End Sub

    Shared em As Boolean = False
    Dim en As Camera
    Shared eo As New List(Of THelper.TVictim)
    Shared ep As Integer


End Class
