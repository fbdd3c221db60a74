' Turns the player's character into a hulk with melee, thunder clap, jump and lift powers, and
' runs any enemy hulks alongside. Setup waits until 200 ms after start. It then reads hotkeys and
' settings from two ini files, registers two hostile relationship groups, requests animation
' dictionaries and builds the menu. Each tick drives the menu, advances mTickCounter and calls
' htick on every THulk in hulkList. While the player's powers are on, it also routes input to the
' player's THulk and refreshes entTargeted and entClose, which lift and attack then use. A
' separate lift camera eases behind and above the player while a large attached entity is carried,
' and eases back out otherwise.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class HULKv
    Inherits Script
    ''' <summary>
    ''' Used as the menu title and written into the marker file created during setup.
    ''' </summary>
    Dim mModName As String = "HULK script mod v1.1 by PelriRia"
    Dim cd As String = "HULKV"
    Dim ce As String = "xxxxxxxxxx"
    Dim cf As String = ""
    ''' <summary>
    ''' Seeded once in isDllInitialized; Nothing until then.
    ''' </summary>
    Shared mRandom As System.Random
    Public mMenu As TMenu

    ''' <summary>
    ''' Shared settings file read for the menu hotkeys and polled by updateScriptName for its
    ''' "menu"/"display" entry.
    ''' </summary>
    Private mSharedIni As CustomIniFile

    ''' <summary>
    ''' Used both as the script's tick interval and as the amount added to mTickCounter each tick.
    ''' </summary>
    Private Shared mInterval As Int16 = 5
    ''' <summary>
    ''' This and the next three fields keep their declared values unless the ini overrides them
    ''' during setup.
    ''' </summary>
    Shared bImpactsLeavePropsAlone As Boolean = False
    Shared playerHulkHealth As Integer = 5000
    Shared enemyHulkHealth As Integer = 5000
    Shared bNoArmyVehicles As Boolean = False

    Shared cr As Integer = 25

    ''' <summary>
    ''' Time of the last poll in updateScriptName, used to limit that poll to one per second.
    ''' </summary>
    Private mLastScriptNameCheck As Date = Now
    ''' <summary>
    ''' The menu opens or closes on this key, and only while mShowMenuHotkeyTwo is also held, unless
    ''' that second key is Keys.None.
    ''' </summary>
    Private mShowMenuHotkey As Keys = Keys.N
    Private mShowMenuHotkeyTwo As Keys = Keys.LControlKey
    ''' <summary>
    ''' Per-mod settings file holding the toggle, thunder clap and lift hotkeys, the health values,
    ''' flags and hulkModel.
    ''' </summary>
    Private Shared mIni As CustomIniFile

    ''' <summary>
    ''' Together with mStartTime, delays all setup in isDllInitialized until 200 ms after
    ''' construction.
    ''' </summary>
    Private bFirstTick As Boolean = True
    Private mStartTime As Date

    ''' <summary>
    ''' Read from the ini during setup. If it is empty, hulkPedModel falls back to this declared
    ''' default and the menu shows "Player char.".
    ''' </summary>
    Shared hulkModel As String = "u_m_y_babyd"
    Private mToggleHotkey As Keys = Keys.None
    Private mToggleHotkeyTwo As Keys = Keys.None

    Private mThunderClapHotkey As Keys = Keys.T
    Private mLiftHotkey As Keys = Keys.E


    Partial Private Class THulk

        Public bPlayer As Boolean

        ''' <summary>
        ''' The tick reads attack, thunder clap and lift input only while this is True on
        ''' playerHulk.
        ''' </summary>
        Public bPowersOn As Boolean
        Private fe As Boolean

        Private B7AAA As Prop

        Dim C7AA1 As THelper.T3DSoundPlayer
        Private attackAnimTime As Double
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

        ''' <summary>
        ''' While the player's hulk is in the air, updateTarget clears both entTargeted and entClose
        ''' instead of scanning.
        ''' </summary>
        Public inAir As Boolean
        Public inWater As Boolean
        Public inAirAux As Boolean
        Public groundPos As Vector3
        Private gs As Entity
        Private BCAAA As Vector3
        Private CCAA1 As Vector3
        Private gt As Boolean
        ''' <summary>
        ''' Stamped with Now on every tick in which the attack input is seen held, just before
        ''' meleeAttack is called.
        ''' </summary>
        Public timerAttacking As Date
        Private gu As Date
        Private gv As Double
        Private gw As Integer
        Private gx As New List(Of Ped)
        Private gz As Date
        Private ha As Int16
        Private hb As Boolean
        Private hc As Double
        ''' <summary>
        ''' For 500 ms after this time, the lift input clears the targets instead of lifting. The
        ''' tick sets it after a baseball is discarded, so holding the key does not pick something
        ''' up at once.
        ''' </summary>
        Public timerIgnoreLift As Date

        ''' <summary>
        ''' When the lift input finds nothing close or targeted, an existing baseball is discarded
        ''' instead.
        ''' </summary>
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

        ''' <summary>
        ''' Excluded from target scans in updateTarget. Its model dimensions size the lift camera
        ''' offsets while it is attached.
        ''' </summary>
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
        ''' <summary>
        ''' When this or bLiftEnt_IsLampPole is set, the tick does not use the lift camera and
        ''' releases it instead.
        ''' </summary>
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
        ''' <summary>
        ''' Excluded from target scans in updateTarget, like entLifted.
        ''' </summary>
        Public handObject As Vehicle
        Private ik As Date
        ''' <summary>
        ''' The tick leaves this unchanged while the thunder clap input is held and resets it to Now
        ''' on every other tick. So performThunderClap receives the time the hold began, from which
        ''' the hold length follows.
        ''' </summary>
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
        ''' <summary>
        ''' Stamped with Now on every tick in which the lift input is held.
        ''' </summary>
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


    ''' <summary>
    ''' The animation dictionaries in these shared fields are created and requested once by
    ''' requestAnimAssets.
    ''' </summary>
    Shared B60AA As THelper.TAnimDict
    Shared C60A1 As THelper.TAnimDict
    ''' <summary>
    ''' Nothing while the player's powers are off. togglePowers sets or clears it.
    ''' </summary>
    Shared playerHulk As THulk = Nothing
    ''' <summary>
    ''' Every entry is ticked once per script tick, walking from the end of the list.
    ''' </summary>
    Shared hulkList As New List(Of THulk)
    ''' <summary>
    ''' Built once during setup from hulkModel, or from its default when the ini value is empty.
    ''' </summary>
    Shared hulkPedModel As Model
    Shared cw As Model
    Shared originalPlayerModel As Model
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


    ''' <summary>
    ''' Filled with three marine ped models during setup.
    ''' </summary>
    Shared troopModelList As New List(Of Model)

    Public Sub New()
        ' The tick interval doubles as the step for mTickCounter, so it advances by 5 each tick,
        ' and the mTickCounter Mod checks below are written against that step.
        Interval = mInterval
        bFirstTick = True
        ' Start point for the 200 ms delay checked in isDllInitialized.
        mStartTime = Now
    End Sub

    Private Sub updateScriptName()
        ' The shared ini is polled at most once per second, not on every tick.
        If Now.Subtract(mLastScriptNameCheck).TotalMilliseconds > 1000 Then
            mLastScriptNameCheck = Now
            ' When the shared entry holds this script's name, the entry is cleared and the menu is
            ' closed and reopened. Clearing it keeps the next poll from reopening the menu again.
            If mSharedIni.settingsGetString("menu", "display", "", True) = THelper.getScriptname() Then
                mSharedIni.WriteINI("menu", "display", "")
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs setup once, 200 ms after start, and returns False until then.
    ''' </summary>
    Private Function isDllInitialized() As Boolean
        If bFirstTick Then
            ' Every tick in the first 200 ms returns False, and the tick handler exits before
            ' doing anything else.
            If Now.Subtract(mStartTime).TotalMilliseconds < 200 Then
                Return False
            End If
            ' Cleared before setup runs, so the setup block runs at most once, even if a later
            ' step throws.
            bFirstTick = False

            ' The seed is the current millisecond, a value from 0 to 999.
            mRandom = New System.Random(Now.Millisecond)
            mSharedIni = New CustomIniFile(".\scripts\FenvoVia.ini")
            mShowMenuHotkey = mSharedIni.settingsGetKey("hkShowMenu", "hotkeys", mShowMenuHotkey, True)
            mShowMenuHotkeyTwo = mSharedIni.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", mShowMenuHotkeyTwo, True)

            ' Creates or overwrites a marker file in the scripts folder, named after the script
            ' and containing mModName.
            Dim scriptStartedIndicator As New System.IO.StreamWriter(".\Scripts\" & THelper.getScriptname() & ".qualanix")
            scriptStartedIndicator.Write(mModName)
            scriptStartedIndicator.Close()

            mIni = New CustomIniFile("")
            ' Each setting is read with the field's current value as its default, so the values
            ' declared above apply wherever the file has no entry.
            mToggleHotkey = mIni.settingsGetKey("hkToggle", "hotkeys", mToggleHotkey, True)
            mToggleHotkeyTwo = mIni.settingsGetKey("hkToggleKeyTwo", "hotkeys", mToggleHotkeyTwo, True)
            mThunderClapHotkey = mIni.settingsGetKey("hkThunderClap", "hotkeys", mThunderClapHotkey, True)
            mLiftHotkey = mIni.settingsGetKey("hkLift", "hotkeys", mLiftHotkey, True)
            playerHulkHealth = mIni.settingsGetInt32("playerHulkHealth", "general", playerHulkHealth, True)
            enemyHulkHealth = mIni.settingsGetInt32("enemyHulkHealth", "general", enemyHulkHealth, True)
            ' Flags are stored as text, and only the exact value "1" turns one on. An entry of
            ' "true" or "yes" reads as False.
            bImpactsLeavePropsAlone = mIni.settingsGetString("bImpactsLeavePropsAlone", "general", If(bImpactsLeavePropsAlone, "1", "0"), True) = "1"
            bNoArmyVehicles = mIni.settingsGetString("bNoArmyVehicles", "general", If(bNoArmyVehicles, "1", "0"), True) = "1"
            ' The declared default is saved before hulkModel is overwritten, so an empty ini value
            ' can still fall back to it below.
            Dim defaultModel As String = hulkModel
            hulkModel = mIni.settingsGetString("hulkModel", "general", hulkModel, True)
            bPlayerCustomProps = mIni.settingsGetString("bPlayerCustomProps", "general", If(bPlayerCustomProps, "1", "0"), True) = "1"
            bEnemyCustomProps = mIni.settingsGetString("bEnemyCustomProps", "general", If(bEnemyCustomProps, "1", "0"), True) = "1"

            ' An empty hulkModel keeps the player's own character; enemies then use the default.
            hulkPedModel = New Model(If(hulkModel = "", defaultModel, hulkModel))
            troopModelList.Add(New Model("s_m_y_marine_01"))
            troopModelList.Add(New Model("s_m_y_marine_03"))
            troopModelList.Add(New Model("s_m_m_marine_01"))
            ' Model hashes of two street light props and a traffic light prop, collected into
            ' lampPoleHashList.
            lampPoleHashList.Add(New Model("prop_streetlight_01").Hash)
            lampPoleHashList.Add(New Model("prop_streetlight_03").Hash)
            lampPoleHashList.Add(New Model("prop_traffic_01a").Hash)
            ' Each dumpster is registered with an offset of 1.2 on X and a rotation of 90 on Y.
            ' getLiftPropData returns these values for a matching entity.
            liftPropHashList_Add(New Model("prop_dumpster_01a").Hash, New Vector3(1.2, 0, 0), New Vector3(0, 90, 0))
            liftPropHashList_Add(New Model("prop_dumpster_02a").Hash, New Vector3(1.2, 0, 0), New Vector3(0, 90, 0))

            ' relGroupTroops holds the support troops, relGroupHulks the enemy hulks.
            relGroupTroops = World.AddRelationshipGroup("HULKV_TROOPS")
            relGroupHulks = World.AddRelationshipGroup("HULKV_HULKS")
            ' Relationships are set per direction, so both calls are needed for each group to hate
            ' the other.
            World.SetRelationshipBetweenGroups(Relationship.Hate, relGroupTroops, relGroupHulks)
            World.SetRelationshipBetweenGroups(Relationship.Hate, relGroupHulks, relGroupTroops)

            ' Holds the hash of WEAPON_PISTOL, computed once here.
            ep = THelper.getHashKey("WEAPON_PISTOL")
            requestAnimAssets()

            ' Item names must match the branches in Form_KeyDown.
            mMenu = New TMenu(mModName)
            mMenu.addItem("toggle", "Toggle HULK powers", "", -1)
            mMenu.addItem("spawn", "Spawn enemy HULK", "", -1)
            mMenu.addItem("model", "HULK model: ", getHulkModelLabel(), -1)
            mMenu.addItem("close", "Close", "", -1)
        End If
        Return True
    End Function

    Shared bRequestPtfxAssets As Boolean = True

    ''' <summary>
    ''' Gives the text shown in the "model" menu item. An empty hulkModel is shown as "Player
    ''' char.".
    ''' </summary>
    Private Function getHulkModelLabel()
        If hulkModel <> "" Then
            Return hulkModel
        Else
            Return "Player char."
        End If
    End Function
    Private Sub togglePowers()
        ' Cover is enabled on every toggle, and the tick turns it off again every 500 counter
        ' units while powers are on.
        Native.Function.Call(Hash.SET_PLAYER_CAN_USE_COVER, Game.Player, True)
        ' Wanted escalation restarts from the current wanted level. Clearing entTargeted keeps a target
        ' picked in the old state from being carried over.
        wantedLevelProgress = Game.Player.WantedLevel
        entTargeted = Nothing
        GameplayCamera.StopShaking()
        Try
            ' The powers are swapped while the screen is faded out. If that throws, the Catch
            ' shows the message and fades the screen back in.
            Game.FadeScreenOut(500)
            ' The wait lets the 500 ms fade finish before the character changes. The 300 ms wait
            ' afterwards gives the change time before the fade-in.
            Wait(500)
            If playerHulk IsNot Nothing Then
                playerHulk.disablePowers()
                playerHulk = Nothing
                UI.ShowSubtitle("HULK powers OFF")
            Else
                playerHulk = New THulk(Game.Player.Character)
                UI.ShowSubtitle("HULK powers ON")
            End If
            Wait(300)
            Game.FadeScreenIn(500)
            If playerHulk IsNot Nothing Then
                ' The shout plays after the fade-in starts, and only when powers were just turned
                ' on.
                playerHulk.shout()
            End If
        Catch ex As Exception
            UI.ShowSubtitle("Error: " & ex.Message)
            Game.FadeScreenIn(500)
        End Try
    End Sub
    Private Sub spawnEnemyHulk()
        ' Unlike togglePowers, which passes the player's character, this passes Nothing. The new
        ' hulk is not stored in this method.
        Dim Hulk As THulk = New THulk(Nothing)
        UI.ShowSubtitle("Hulk enemy created!")
    End Sub
    Public Sub Form_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    End Sub
    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' With no second key set, the first key alone is enough.
        If e.KeyCode = mShowMenuHotkey Then
            If mShowMenuHotkeyTwo = Keys.None OrElse THelper._iskeyPressed(mShowMenuHotkeyTwo) Then
                If mMenu.bMenuOn Then mMenu.closeMenu() Else mMenu.showMenu()
            End If
        End If
        If e.KeyCode = mToggleHotkey Then
            If mToggleHotkeyTwo = Keys.None OrElse THelper._iskeyPressed(mToggleHotkeyTwo) Then
                togglePowers()
            End If
        End If

        ' While the menu takes text input, keys are not passed on as menu navigation.
        If mMenu.userInputInProgress() Then
            Return
        End If
        ' Only a selectItem result acts. Other results, such as navigation, need nothing further
        ' here.
        If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            If mMenu.selectedItem().name = "toggle" Then
                togglePowers()
                mMenu.closeMenu()
            ElseIf mMenu.selectedItem().name = "spawn" Then
                spawnEnemyHulk()
            ElseIf mMenu.selectedItem().name = "model" Then
                ' Selecting the model item only refreshes its displayed value from hulkModel.
                mMenu.selectedItem().value = getHulkModelLabel()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Called once during setup. It requests the fat movement clipset and every dictionary held in
    ''' the shared TAnimDict fields.
    ''' </summary>
    Private Sub requestAnimAssets()
        Native.Function.Call(Hash.REQUEST_ANIM_DICT, "move_m@fat@a")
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



    ''' <summary>
    ''' Filled during setup with pole-like prop hashes. A lookup compares a model hash against these
    ''' values.
    ''' </summary>
    Shared lampPoleHashList As New List(Of Integer)


    ''' <summary>
    ''' Entries are added by liftPropHashList_Add and searched one by one. Duplicates are not
    ''' rejected, so a lookup returns the first matching entry.
    ''' </summary>
    Shared liftPropHashList As New List(Of TLiftProp)


    ''' <summary>
    ''' Returns False for an empty list or when no entry has the given hash.
    ''' </summary>
    Shared Function liftPropHashList_Contains(hash As Integer) As Boolean
        For Each p In liftPropHashList
            If p.hash = hash Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Compares ent.Model.Hash, so ent must be non-Nothing. Returns Nothing when no registered prop
    ''' matches.
    ''' </summary>
    Shared Function getLiftPropData(ent As Entity) As TLiftProp
        For Each p In liftPropHashList
            If p.hash = ent.Model.Hash Then
                Return p
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Vector3 is a structure, so an omitted offset or rotation becomes the zero vector.
    ''' </summary>
    Shared Sub liftPropHashList_Add(pHash As Integer, Optional pOffset As Vector3 = Nothing, Optional pRotation As Vector3 = Nothing)
        Dim p = New TLiftProp(pHash, pOffset, pRotation)
        liftPropHashList.Add(p)
    End Sub

    ''' <summary>
    ''' Fractional progress whose ceiling is applied as the wanted level. togglePowers resets it to
    ''' the current wanted level.
    ''' </summary>
    Shared wantedLevelProgress As Double = 0

    ''' <summary>
    ''' True for 100 ms after the tick last saw the look-behind control held. While true, no marker
    ''' is drawn and both targets are cleared.
    ''' </summary>
    Private Shared Function isLookingBehind() As Boolean
        Return Now.Subtract(ds).TotalMilliseconds < 100
    End Function
    Private Shared Sub escalateWantedLevel(pedHandle As Integer)
        ' Acts only when the given handle belongs to the player's hulk. Other hulks never change
        ' the wanted level here.
        If playerHulk IsNot Nothing AndAlso playerHulk.hulk.Handle = pedHandle Then
            Dim blnTriggered As Boolean = False
            ' Scans peds within 50 units of the player.
            For Each ped In World.GetNearbyPeds(Game.Player.Character, 50)
                Try
                    If THelper.Exists(ped) AndAlso ped.IsAlive Then

                        Select Case THelper.GetPedType(ped)
                            Case THelper.pedType.Cop, THelper.pedType.Army, THelper.pedType.SWAT


                                ' The wanted level is the ceiling of wantedLevelProgress and is only
                                ' ever raised. Example: at wanted 2, wantedLevelProgress goes from 2.0
                                ' to 2.1, so the level becomes 3 on the first sighting.
                                ' wantedLevelProgress stops growing once it reaches 6.
                                If wantedLevelProgress < 6.0 Then wantedLevelProgress += 0.1
                                If System.Math.Ceiling(wantedLevelProgress) > Game.Player.WantedLevel Then
                                    Game.Player.WantedLevel = CInt(System.Math.Ceiling(wantedLevelProgress))
                                End If
                                ' The first live cop, army or SWAT ped found ends the scan, so one
                                ' call adds at most 0.1, however many such peds are near.
                                Exit Sub
                            Case Else

                        End Select
                    End If
                Catch

                End Try
            Next

        End If
    End Sub

    ''' <summary>
    ''' Called each tick only while playerHulk exists. It passes a zero vector, the current target
    ''' and whether move-up is also held.
    ''' </summary>
    Private Sub checkJumpInput()
        If THelper.isButtonPressed(THelper.controls.INPUT_JUMP) Then
            playerHulk.jump(Vector3.Zero, entTargeted, THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY))
        End If

    End Sub
    ''' <summary>
    ''' These hold the group ids returned by AddRelationshipGroup during setup.
    ''' </summary>
    Shared relGroupTroops As Integer
    Shared relGroupHulks As Integer
    Shared dw As Boolean = False
    Shared dx As Boolean = False
    Shared bPlayerCustomProps As Boolean = False
    Dim mTickCounter As Int16 = 0
    Dim targetRayEnd As Vector3
    Shared bEnemyCustomProps As Boolean = False
    ''' <summary>
    ''' Target picked by updateTarget from the camera ray or the nearby fallback. Used by attacks,
    ''' jumps, lifts and the marker.
    ''' </summary>
    Dim entTargeted As Entity = Nothing
    ''' <summary>
    ''' Object directly in front of the character. The lift input prefers it over entTargeted.
    ''' </summary>
    Dim entClose As Entity = Nothing
    Dim eh As Double = 1
    Dim ei As Double = 0.01
    ''' <summary>
    ''' These input flags are refreshed each tick only while the player's powers are on. Otherwise
    ''' they keep their last values.
    ''' </summary>
    Shared bAimPressed As Boolean = False
    Shared bSprintPressed As Boolean = False
    Shared bMoveUpPressed As Boolean = False
    Shared bAttackPressed As Boolean = False

    Private Sub drawTargetMarker()
        If isLookingBehind() Then Exit Sub

        ' Far end of the 75-unit targeting ray used by updateTarget. drawTargetMarker runs before
        ' updateTarget in the tick, so updateTarget sees this tick's camera.
        targetRayEnd = GameplayCamera.Position + THelper.RotationToDirection(GameplayCamera.Rotation) * 75
        If THelper.Exists(entTargeted) Then
            Dim eDist As Double = entTargeted.Position.DistanceTo(GameplayCamera.Position)
            ' The marker radius grows with distance at 0.025 per unit, clamped to 0.1 to 1.
            ' Example: at 20 units it is 0.5, at 2 units it is clamped to 0.1, and beyond 40 units
            ' it stays 1.
            Dim radius As Double = System.Math.Max(0.1, System.Math.Min(1, eDist * 0.025))

            Dim radiusVect As New Vector3(1, 1, 1)
            radiusVect = radiusVect * radius

            Dim dimensions As Vector3 = entTargeted.Model.GetDimensions()
            Dim pos As Vector3 = entTargeted.Position
            If entTargeted.Model.IsPed Then
                ' For a ped, the marker sits 0.5 above the position of bone 31086 instead of above
                ' the model's full height.
                dimensions.Z = 0.5

                pos = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, entTargeted, 31086, 0, 0, 0)
            End If

            ' The cone is placed above the entity's height and faces along the camera direction.
            World.DrawMarker(MarkerType.UpsideDownCone, pos + Vector3.WorldUp * dimensions.Z, THelper.RotationToDirection(GameplayCamera.Rotation), Vector3.Zero, radiusVect, Drawing.Color.FromArgb(150, 200, 0, 0))
        End If

    End Sub

    ''' <summary>
    ''' Current offsets of the lift camera from the gameplay camera. They start at 0 and ease toward
    ''' the target values below.
    ''' </summary>
    Private Shared liftCamOffsetForward As Double = 0
    Private Shared liftCamOffsetUp As Double = 0

    ''' <summary>
    ''' Default target offsets. The tick overwrites them from the lifted entity's dimensions before
    ''' each liftCamTick.
    ''' </summary>
    Private Shared liftCamTargetForward As Double = -2
    Private Shared liftCamTargetUp As Double = 2

    Private Sub updateTarget()
        ' The scan runs only when mTickCounter is a multiple of 100, which is every 20th tick.
        If mTickCounter Mod 100 <> 0 Then Exit Sub

        If isLookingBehind() Then
            entTargeted = Nothing
            entClose = Nothing
            Exit Sub
        End If

        If Not playerHulk.inAir Then
            Dim exclList As List(Of Integer) = New List(Of Integer)
            ' The entity being carried and the hand object are collected so they cannot become the
            ' target.
            If THelper.Exists(playerHulk.entLifted) Then
                exclList.Add(playerHulk.entLifted.Handle)
            End If
            If THelper.Exists(playerHulk.handObject) Then
                exclList.Add(playerHulk.handObject.Handle)
            End If

            ' The ray test gets no exclusion list, so exclusion and the camera-side check are
            ' applied to its result afterwards.
            entTargeted = THelper.getTargetedDistEntity(GameplayCamera.Position, targetRayEnd, 75, Game.Player.Character, 0)

            Dim vectDir As Vector3 = GameplayCamera.Direction
            vectDir.Z = 0
            Dim pos As Vector3 = Game.Player.Character.Position + vectDir * 0.4 + Vector3.WorldUp * 0.2

            ' A zero-length capsule of radius 0.5 just ahead of the character finds a close
            ' object. When present, entClose wins over entTargeted at lift time.
            Dim res As RaycastResult = World.RaycastCapsule(pos, pos, 0.5, IntersectOptions.Everything, Game.Player.Character)

            entClose = Nothing
            If res.DitHitEntity Then entClose = res.HitEntity


            If THelper.Exists(entTargeted) Then
                Dim isCachegObj As Boolean = False
                For Each h As Integer In exclList
                    If h = entTargeted.Handle Then
                        isCachegObj = True
                        Exit For
                    End If
                Next
                ' A hit that is closer to the camera than to the player lies between them, behind
                ' the character from the view, and is dropped.
                If isCachegObj OrElse (entTargeted.Position.DistanceTo(GameplayCamera.Position) < entTargeted.Position.DistanceTo(Game.Player.Character.Position)) Then
                    entTargeted = Nothing
                End If
            End If


            If (Not THelper.Exists(entTargeted)) Then
                ' Fallback: after reloading entities within 35 units, a nearby entity is picked
                ' with radius 3, with the exclusion list passed this time.
                THelper.reloadEntitiesAround(Game.Player.Character, 35, True, False)
                entTargeted = THelper.getTargetedEntity(Nothing, 3, True, True, True, exclList)
            End If
        Else
            entTargeted = Nothing
            entClose = Nothing
        End If

    End Sub

    Private Sub liftCamTick()

        ' bFirstPersonView is true in first-person view. In that case the lift camera is dropped at once
        ' instead of eased out.
        If bFirstPersonView Then
            releaseLiftCam(True)
        Else
            ' On the first call the camera is only created at the gameplay camera pose. Easing
            ' starts on the next call.
            If Not Native.Function.Call(Of Boolean)(Hash.DOES_CAM_EXIST, liftCam) Then
                liftCam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, GameplayCamera.FieldOfView)
            Else
                ' Each call closes 10% of the remaining gap. Example: toward -2 from 0, the
                ' forward offset goes -0.2, then -0.38, then -0.542.
                liftCamOffsetForward += (liftCamTargetForward - liftCamOffsetForward) * 0.1
                liftCamOffsetUp += (liftCamTargetUp - liftCamOffsetUp) * 0.1
                updateLiftCamPos()
            End If
        End If

    End Sub

    Shared liftCam As Camera = Nothing

    Private Shared Sub releaseLiftCam(force As Boolean)
        ' Each call moves both offsets 10% closer to zero. The camera is destroyed once both are
        ' at most 0.01, or at once when force is set.
        liftCamOffsetForward += liftCamOffsetForward * -1 * 0.1
        liftCamOffsetUp += liftCamOffsetUp * -1 * 0.1
        Try
            ' A negative forward offset already passes its test, so the up offset decides.
            ' Example: from 0.9 it needs 43 calls, since 0.9 × 0.9^43 is about 0.0097.
            If force OrElse (liftCamOffsetForward <= 0.01 AndAlso liftCamOffsetUp <= 0.01) Then
                If Native.Function.Call(Of Boolean)(Hash.DOES_CAM_EXIST, liftCam) Then
                    World.RenderingCamera = Nothing
                    liftCam.Destroy()
                    liftCam = Nothing
                End If
            Else
                updateLiftCamPos()
            End If
        Catch
        End Try
    End Sub

    Private Shared Sub updateLiftCamPos()
        ' Rendering through liftCam is reasserted on every call, and that call needs liftCam to
        ' exist.
        World.RenderingCamera = liftCam
        If liftCam.IsActive Then
            ' liftCamOffsetForward moves along the view direction, so a negative value places the camera
            ' behind. liftCamOffsetUp raises it.
            liftCam.Position = GameplayCamera.Position + GameplayCamera.Direction * liftCamOffsetForward + Vector3.WorldUp * liftCamOffsetUp
            liftCam.Rotation = GameplayCamera.Rotation
        End If
    End Sub

    ''' <summary>
    ''' Points a camera at the first hulk in hulkList, 5 behind and 1 above in the hulk's own frame
    ''' and with its rotation. It is destroyed and rendering is handed back when the list is empty.
    ''' </summary>
    Private Sub fc()
        If hulkList.Count > 0 Then
            If en Is Nothing Then
                ' The first call only creates the camera. Placement starts on the following call.
                en = World.CreateCamera(GameplayCamera.Position, hulkList(0).hulk.Position, 50)
            Else
                World.RenderingCamera = en
                If en.IsActive Then
                    en.Position = hulkList(0).hulk.GetOffsetInWorldCoords(Vector3.RelativeBack * 5 + Vector3.RelativeTop * 1)
                    en.Rotation = hulkList(0).hulk.Rotation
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

        ' No other tick work runs until setup has finished.
        If Not isDllInitialized() Then Exit Sub

        updateScriptName()

        mMenu.menuTick()
        THelper.heavyCarsTick(mInterval)
        ' mTickCounter runs 0, 5, 10 and so on up to 1000. The tick after 1000 adds 5 to reach
        ' 1005 and is reset to 0.
        mTickCounter += mInterval
        ' mTickCounter is an Int16, kept small by this reset. The first-person check (view mode 4) is
        ' refreshed once per cycle, not every tick.
        If mTickCounter > 1000 Then
            mTickCounter = 0
            bFirstPersonView = Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE) = 4
        End If
        THelper.avoidRagdollTick()

        If playerHulk IsNot Nothing Then
            checkJumpInput()

            If mTickCounter Mod 500 = 0 Then
                If Game.Player.WantedLevel = 0 Then
                    If THelper.getHeavyCarsList(Game.Player.Character).Count > 0 Then
                    End If
                End If
            End If

            ' Lamp poles and peds never use the lift camera, and the camera runs only while the
            ' lifted entity is attached.
            If playerHulk.isLifting AndAlso Not playerHulk.bLiftEnt_IsLampPole AndAlso Not playerHulk.liftedEntIsped AndAlso playerHulk.entLifted.IsAttached Then

                Dim mDimensions As Vector3 = playerHulk.entLifted.Model.GetDimensions
                ' The camera sits behind and above in proportion to the load. Example: a body 4.5
                ' long and 1.5 high gives liftCamTargetForward -2.25 and liftCamTargetUp 0.9.
                liftCamTargetUp = mDimensions.Z * 0.6
                liftCamTargetForward = mDimensions.Y * -0.5

                liftCamTick()
            Else
                releaseLiftCam(False)
            End If


        End If

        ' The loop walks from the end so it stays valid if entries are removed from hulkList while
        ' it runs.
        For n As Integer = hulkList.Count - 1 To 0 Step -1
            hulkList(n).htick()
        Next

        If THelper.isButtonPressed(THelper.controls.INPUT_LOOK_BEHIND) Then
            ' Stamps the time for isLookingBehind, which allows 100 ms after the last tick the
            ' control was held.
            ds = Now
        End If

        If playerHulk IsNot Nothing AndAlso playerHulk.bPowersOn Then
            bAimPressed = THelper.isButtonPressed(THelper.controls.INPUT_AIM)
            bMoveUpPressed = THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY)
            bSprintPressed = THelper.isButtonPressed(THelper.controls.INPUT_SPRINT)

            ' AndAlso binds tighter than OrElse, so the reload button counts as attack only on a
            ' controller.
            bAttackPressed = THelper.isButtonPressed(THelper.controls.INPUT_ATTACK) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_RELOAD)
            If bAttackPressed Then
                playerHulk.timerAttacking = Now
                playerHulk.meleeAttack(entTargeted, 1, False)
            End If

            ' Held: charging continues. Released: performThunderClap gets the time charging
            ' started, then the timer restarts.
            If THelper._iskeyPressed(mThunderClapHotkey) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_COVER) Then
                playerHulk.thunderClapStart()
            Else
                playerHulk.performThunderClap(playerHulk.timerChargingThunderClap)
                playerHulk.timerChargingThunderClap = Now
            End If

            If THelper._iskeyPressed(mLiftHotkey) OrElse THelper.usingController() AndAlso THelper.isButtonPressed(THelper.controls.INPUT_AIM) Then
                playerHulk.timerIgnoreShove = Now
                ' This 500 ms window follows a baseball discard and keeps a held key from lifting
                ' something at once.
                If Now.Subtract(playerHulk.timerIgnoreLift).TotalMilliseconds < 500 Then
                    entTargeted = Nothing
                    entClose = Nothing
                Else
                    ' Priority: an object right in front, then the aimed target, then dropping a
                    ' held baseball.
                    If THelper.Exists(entClose) Then
                        playerHulk.liftEntity(entClose)
                    Else
                        If THelper.Exists(entTargeted) Then
                            playerHulk.liftEntity(entTargeted)
                        Else
                            If THelper.Exists(playerHulk.baseball) Then
                                playerHulk.discardBaseball()
                                playerHulk.timerIgnoreLift = Now
                            End If
                        End If
                    End If
                End If

            End If

            ' The marker is drawn before updateTarget so the ray end it computes is current when
            ' the scan runs.
            drawTargetMarker()

            updateTarget()

            If mTickCounter Mod 500 = 0 Then
                ' Every 500 mTickCounter units, a wanted level of 1 is raised to 2.
                If Game.Player.WantedLevel = 1 Then Game.Player.WantedLevel = 2
                ' Cover is switched off again on each of these passes, since togglePowers switches
                ' it on at every toggle.
                Native.Function.Call(Hash.SET_PLAYER_CAN_USE_COVER, Game.Player, False)
            End If
        Else
            ' Without active powers, any old target is cleared so it is not used when powers
            ' return.
            entTargeted = Nothing
        End If

        ' Victims are ticked from the end, and a failure in one victim's tick is swallowed so the
        ' others still run.
        For m As Integer = victimList.Count - 1 To 0 Step -1
            Try
                victimList(m).tick()
            Catch

            End Try
        Next

        THelper.update3DSoundPos(Game.Player.Character.Position)
        ' Runs after all victim ticks so entries finished in this tick are cleared from
        ' victimList.
        THelper.clearDoneVictims(victimList)

    End Sub

    ''' <summary>
    ''' True when the follow camera view mode is 4. It is refreshed only when mTickCounter resets.
    ''' </summary>
    Shared bFirstPersonView As Boolean = False
    ''' <summary>
    ''' Camera created and moved by fc to follow the first entry in hulkList.
    ''' </summary>
    Dim en As Camera
    ''' <summary>
    ''' Shared list of victims, each ticked by the tick handler and cleared by clearDoneVictims once
    ''' finished.
    ''' </summary>
    Shared victimList As New List(Of THelper.TVictim)
    Shared ep As Integer


End Class
