' Runs a meteor-shower mod as a timed game script. Each tick, Form_Tick first waits on
' isDllInitialized, which after 200 ms loads settings from two ini files and builds the menu once.
' It then releases expired entities and, while bActive is set, spawns planes and batches of rock
' props. It also advances every TMeteor in mRocks. createRocks places each prop above and around
' the player and wraps it in a TMeteor, whose tick pushes it along a fixed direction until a hit,
' water or a stall calls detonate; detonate damages nearby peds and vehicles, hands trains to
' derailTrain and may spawn pieces, some as new TMeteor instances. Helper classes add themselves
' to shared lists in their constructors and drop out in tick, so the script only loops over those
' lists.
Option Strict Off
Option Explicit On ' to prevent typing mistakes

Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports THelper

''' <summary>
''' Script subclass: the host raises Tick every Interval ms and KeyDown for keyboard input. Tuning
''' values and the entity lists are Shared, so the nested TMeteor, TNoLongerNeeded and TTrainMover
''' classes read and change them without holding a reference to the script.
''' </summary>
Public Class Meteors
    Inherits Script

#Region "User variables and Init-Code"
    ''' <summary>
    ''' Used as the menu title and as the text written into the start file that isDllInitialized
    ''' creates.
    ''' </summary>
    Dim mModName As String = "Meteors NIB Style v1.2"
    Dim mBaseProjectName As String = "BaseScriptProject"
    Dim mDummyKey As String = "xxxxxxxxxx"
    Dim mDummyText As String = ""
    ''' <summary>
    ''' Shared so TMeteor can roll its scale and spin. It stays Nothing until isDllInitialized seeds
    ''' it, so no TMeteor may be built before that first successful init.
    ''' </summary>
    Private Shared mRandom As Random

    Public mMenu As TMenu
    ''' <summary>
    ''' Separate ini from mIni; it supplies the menu hotkeys and the menu/display entry that
    ''' updateScriptName polls.
    ''' </summary>
    Dim mSharedIni As CustomIniFile
    ''' <summary>
    ''' Throttles updateScriptName to one shared-ini read per second.
    ''' </summary>
    Dim mLastScriptNameCheck As DateTime = DateAndTime.Now
    Dim mShowMenuHotkey As Keys = Keys.N
    ''' <summary>
    ''' Modifier that must be held together with mShowMenuHotkey; Keys.None drops that requirement.
    ''' </summary>
    Dim mShowMenuHotkeyTwo As Keys = Keys.LControlKey

    Dim mIni As CustomIniFile
    ''' <summary>
    ''' Serves as the script's tick Interval in ms and as the step added to mTickCounter each tick,
    ''' so counter checks such as Mod 500 count in those units.
    ''' </summary>
    Dim mInterval As Short = 5
    ''' <summary>
    ''' Cleared by isDllInitialized once settings are loaded, so the setup block runs a single time.
    ''' </summary>
    Dim bFirstTick As Boolean = True
    ''' <summary>
    ''' Start of the 200 ms grace period that isDllInitialized waits out before touching the game.
    ''' </summary>
    Dim mStartTime As DateTime
    ''' <summary>
    ''' Keys.None until read from the ini; it must match a pressed key before toggleIt fires from
    ''' the keyboard.
    ''' </summary>
    Dim mToggleHotkey As Keys = Keys.None
#End Region

    ''' <summary>
    ''' Filled on the first rock creation with four boulder models and seven piece models (eleven in
    ''' all); createRocks picks ordinary rocks from it.
    ''' </summary>
    Dim mRockModels As List(Of Model) = New List(Of Model)
    Dim mLastRockCreation As DateTime
    Dim bActive As Boolean = False
    ''' <summary>
    ''' Player position saved at the end of each active tick and by toggleIt; createRocks uses it to
    ''' estimate motion when the reported velocity is under 1.
    ''' </summary>
    Dim mLastPlayerPos As Vector3
    ''' <summary>
    ''' Plane spawning waits 15 seconds from this time; toggleIt resets it so no plane appears right
    ''' at activation.
    ''' </summary>
    Dim mLastPlaneSpawn As DateTime
    Dim mPlaneModels As List(Of Integer) = New List(Of Integer)
    Dim bBigMeteorActive As Boolean = False
    ''' <summary>
    ''' Milliseconds that must pass after mLastBigMeteor before the next big meteor; starts at 10000
    ''' and is re-rolled to 15000–19999 after each one.
    ''' </summary>
    Dim mBigMeteorDelay As Integer = 10000
    ''' <summary>
    ''' Left at DateTime.MinValue until the first big meteor, so the first rock of the first batch
    ''' is a big meteor.
    ''' </summary>
    Dim mLastBigMeteor As DateTime
    ''' <summary>
    ''' Also starts at DateTime.MinValue, so createRocks' three-second pause after a big meteor does
    ''' not block the first batch.
    ''' </summary>
    Dim mBigMeteorCreated As DateTime
    ''' <summary>
    ''' Refreshed while the player moves faster than 3 or is not ragdolled; once it is over 10 s
    ''' old, createRocks halves the spawn distance.
    ''' </summary>
    Dim mLastPlayerMoving As DateTime
    ''' <summary>
    ''' Added to each spawn distance; toggleIt sets it to 25 and every rock spawned takes 0.1 off,
    ''' so it reaches zero after 250 rocks.
    ''' </summary>
    Dim mExtraDistance As Double = 0
    ''' <summary>
    ''' Handles of peds already given a reaction, capped at 25 by dropping the oldest entry.
    ''' </summary>
    Dim mReactedPeds As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Read once at init; it picks createProp over World.CreateProp and releasing over deleting
    ''' throughout the file.
    ''' </summary>
    Private Shared bIsOnline As Boolean = False
    Private Shared bCreatePiecesAfterExp As Boolean = True
    Private Shared bUseFireFXOnfall As Boolean = True
    Private Shared bUseFireFX2Onfall As Boolean = True
    ''' <summary>
    ''' Random.Next excludes its upper bound, so with 0 and 4 the roll gives 0–3 and the inclusive
    ''' loop in createRocks spawns 1–4 rocks.
    ''' </summary>
    Private Shared minRocksPerCreation As Integer = 0
    Private Shared maxRocksPerCreation As Integer = 4
    ''' <summary>
    ''' Minimum milliseconds between rock batches; the menu keeps it at 100 or more.
    ''' </summary>
    Private Shared timeCreateNewRocks As Integer = 500
    Private Shared bStopOnPlayerDeath As Boolean = True
    ''' <summary>
    ''' radiusMinDist and radiusMaxDist bound the random horizontal spawn distance; the menu keeps
    ''' min within 0..max.
    ''' </summary>
    Private Shared radiusMinDist As Integer = 20
    Private Shared radiusMaxDist As Integer = 85
    ''' <summary>
    ''' Maximum spawn height above the base position; rocks start between 80% of this and the full
    ''' value, e.g. 168–209 for 210.
    ''' </summary>
    Private Shared heightOfGround As Integer = 210
    Private Shared bKeepRocks As Boolean = True
    Private Shared bCreateDistantRocks As Boolean = True
    Private Shared bUseExtraExplosionFX As Boolean = True
    Private Shared bDrawLight As Boolean = True
    ''' <summary>
    ''' Each channel read from the ini is clamped to 0..255 before use; alpha is fixed at 255.
    ''' </summary>
    Private Shared lightColor As Color = Color.FromArgb(255, 255, 200, 50)
    ''' <summary>
    ''' Steps by mInterval and goes back to 0 once it passes 1000, so it takes the values 0, 5, ...,
    ''' 1000; the Mod 500, Mod 1000 and Mod 100 checks fire on the matching multiples within that
    ''' cycle.
    ''' </summary>
    Private Shared mTickCounter As Short = 0
    ''' <summary>
    ''' Max speed for ordinary rocks; distant rocks use 150 and big meteors 250.
    ''' </summary>
    Private Shared mDefaultMaxSpeed As Double = 80.0
    ''' <summary>
    ''' Handles of distant rocks still alive; remove() takes a handle out, and createRocks adds a
    ''' distant rock only while fewer than two are listed.
    ''' </summary>
    Private Shared mDistantRocks As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Every live falling object, including pieces from a big meteor; Form_Tick ticks and prunes it
    ''' even while the rain is off, so falling rocks finish after toggling.
    ''' </summary>
    Private Shared mRocks As List(Of TMeteor) = New List(Of TMeteor)
    Private Shared mPieceModels As List(Of Model) = New List(Of Model)
    Private Shared mBoulderHashes As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Model hashes that make a TMeteor count as a big meteor, which changes its FX, lights, blast
    ''' and pieces.
    ''' </summary>
    Private Shared mBigMeteorHashes As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Entities waiting to be released after their lifetime; each TNoLongerNeeded adds and removes
    ''' itself.
    ''' </summary>
    Private Shared mNoLongerNeeded As List(Of TNoLongerNeeded) = New List(Of TNoLongerNeeded)
    ''' <summary>
    ''' Handles of trains already derailed or recreated, so a second blast on the same train returns
    ''' early.
    ''' </summary>
    Private Shared mHandledTrains As List(Of Integer) = New List(Of Integer)
    Private Shared mTrainMovers As List(Of TTrainMover) = New List(Of TTrainMover)
    Private Shared mPedKillers As List(Of TPedKiller) = New List(Of TPedKiller)

    ''' <summary>
    ''' Every second, checks whether the shared ini's menu/display entry names this script; if it
    ''' does, clears the entry and reopens the menu, letting another script request this menu by
    ''' writing that name.
    ''' </summary>
    Private Sub updateScriptName()
        Dim dif As TimeSpan = DateAndTime.Now.Subtract(mLastScriptNameCheck)
        If dif.TotalMilliseconds > 1000 Then
            mLastScriptNameCheck = DateAndTime.Now
            If mSharedIni.settingsGetString("menu", "display", "", True) = getScriptname() Then
                mSharedIni.WriteINI("menu", "display", "")
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only sets the tick interval and start time; everything that touches the game is deferred to
    ''' isDllInitialized on the first tick after 200 ms.
    ''' </summary>
    Public Sub New()
        Interval = mInterval
        bFirstTick = True
        mStartTime = DateAndTime.Now
    End Sub

    ''' <summary>
    ''' Returns False during the first 200 ms, then performs the one-time setup on the next call and
    ''' returns True from then on; Form_Tick does nothing until it returns True.
    ''' </summary>
    Private Function isDllInitialized() As Boolean

        If bFirstTick Then
            If DateAndTime.Now.Subtract(mStartTime).TotalMilliseconds < 200 Then
                Return False
            End If
            ' Online state is sampled once here and never refreshed.
            bIsOnline = [Function].Call(Of Boolean)(Hash.NETWORK_IS_GAME_IN_PROGRESS)
            bFirstTick = False

            ' mRandom must exist before the first TMeteor, which is why it is created here rather
            ' than at field initialisation order.
            mRandom = New Random(DateAndTime.Now.Millisecond)
            mSharedIni = New CustomIniFile(".\scripts\FenvoVia.ini")
            ' The final True argument is passed to the helper on every settings read in this
            ' block.
            mShowMenuHotkey = mSharedIni.settingsGetKey("hkShowMenu", "hotkeys", mShowMenuHotkey, True)
            mShowMenuHotkeyTwo = mSharedIni.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", mShowMenuHotkeyTwo, True)

            ' Writes the mod name into a file in the Scripts folder named after getScriptname's
            ' value, overwriting any earlier one.
            Dim ScriptStartedIndicator As New StreamWriter(".\Scripts\" & getScriptname() & ".qualanix")
            ScriptStartedIndicator.Write(mModName)
            ScriptStartedIndicator.Close()
            ScriptStartedIndicator.Dispose()

            mIni = New CustomIniFile("")

            mIni.settingsGetString("help", "hotkeys", "http://modauthor.example/2014/04/how-to-customize-keyboard-controls.html", True)
            mToggleHotkey = mIni.settingsGetKey("hkToggle", "hotkeys", mToggleHotkey, True)
            ' Screen-fix coefficients are read with the helper's current values as defaults and
            ' passed straight back to the helper setters.
            setScreenHeightCoef(mIni.settingsGetDouble("screenHeightCoef", "screenFix", getScreenHeightCoef(), True))
            setScreenWidthCoef(mIni.settingsGetDouble("screenWidthCoef", "screenFix", getScreenwidthCoef(), True))
            setbUseCustomScreenCoef(mIni.settingsGetString("bUseCustomScreenCoef", "screenFix", "0", True) = "1")

            ' A boolean setting is True only when the stored string is exactly "1"; any other text
            ' reads as False.
            bCreatePiecesAfterExp = mIni.settingsGetString("bCreatePiecesAfterExp", "general", "1", True) = "1"
            bUseFireFXOnfall = mIni.settingsGetString("bUseFireFXOnfall", "general", "1", True) = "1"
            bUseFireFX2Onfall = mIni.settingsGetString("bUseFireFX2Onfall", "general", "1", True) = "1"
            bStopOnPlayerDeath = mIni.settingsGetString("bStopOnPlayerDeath", "general", "1", True) = "1"
            bKeepRocks = mIni.settingsGetString("bKeepRocks", "general", "1", True) = "1"
            bCreateDistantRocks = mIni.settingsGetString("bCreateDistantRocks", "general", "1", True) = "1"
            bUseExtraExplosionFX = mIni.settingsGetString("bUseExtraExplosionFX", "general", "1", True) = "1"
            bDrawLight = mIni.settingsGetString("bDrawLight", "general", "1", True) = "1"

            ' Integer settings are loaded without the clamping the menu applies, so values from
            ' the ini file reach createRocks as written.
            minRocksPerCreation = mIni.settingsGetInt32("minRocksPerCreation", "general", minRocksPerCreation, True)
            maxRocksPerCreation = mIni.settingsGetInt32("maxRocksPerCreation", "general", maxRocksPerCreation, True)
            timeCreateNewRocks = mIni.settingsGetInt32("timeCreateNewRocks", "general", timeCreateNewRocks, True)
            radiusMinDist = mIni.settingsGetInt32("radiusMinDist", "general", radiusMinDist, True)
            radiusMaxDist = mIni.settingsGetInt32("radiusMaxDist", "general", radiusMaxDist, True)
            heightOfGround = mIni.settingsGetInt32("heightOfGround", "general", heightOfGround, True)
            lightColor = Color.FromArgb(255, System.Math.Max(0, System.Math.Min(255, mIni.settingsGetInt32("light_color_R", "general", lightColor.R, True))), System.Math.Max(0, System.Math.Min(255, mIni.settingsGetInt32("light_color_G", "general", lightColor.G, True))), System.Math.Max(0, System.Math.Min(255, mIni.settingsGetInt32("light_color_B", "general", lightColor.B, True))))

            ' Item names given here are the keys Form_KeyDown compares against, so a renamed item
            ' needs the matching branch changed too.
            mMenu = New TMenu(mModName)
            mMenu.addItem("toggle", "Toggle meteors rain", "", -1).description.Add("Let it rain!")
            mMenu.addItem("preset1", "Load Preset 1", "", -1).description.Add("Little hard to survive, closer impacts")
            mMenu.addItem("preset2", "Load Preset 2", "", -1).description.Add("Medium difficulty")
            mMenu.addItem("preset3", "Load Preset 3", "", -1).description.Add("Kinda easy")
            mMenu.addItem("loadscene", "''Appropriated weather for a 'dooms days'...''", "", -1)
            mMenu.addItem("bCreatePiecesAfterExp", "Create small props from explosion: ", CStr(bCreatePiecesAfterExp), -1).description.Add("Set if will generate small rocks after impact")
            mMenu.addItem("bUseFireFXOnfall", "Use Fire FX on fall: ", CStr(bUseFireFXOnfall), -1).description.Add("Use main fire FX on fall")
            mMenu.addItem("bUseFireFX2Onfall", "Use extra Fire FX on fall: ", CStr(bUseFireFX2Onfall), -1).description.Add("Use secondary fire FX on fall")
            mMenu.addItem("bStopOnPlayerDeath", "Stop on player death: ", CStr(bStopOnPlayerDeath), -1)
            mMenu.addItem("bKeepRocks", "Keep meteors after impact: ", CStr(bKeepRocks), -1).description.Add("Keep meteors for a while after impact")
            mMenu.addItem("bCreateDistantRocks", "Create distant meteors: ", CStr(bCreateDistantRocks), -1).description.Add("Create distant meteor for more realism")
            mMenu.addItem("bUseExtraExplosionFX", "Use extra explosion FX: ", CStr(bUseExtraExplosionFX), -1).description.Add("Bigger explosions")
            mMenu.addItem("bDrawLight", "Use extra explosion FX: ", CStr(bDrawLight), -1).description.Add("You can set the color in the mod .ini file")
            mMenu.addItem("minRocksPerCreation", "Min. meteors per creation: ", CStr(minRocksPerCreation), -1)
            mMenu.addItem("maxRocksPerCreation", "Max. meteors per creation: ", CStr(maxRocksPerCreation), -1)
            mMenu.addItem("timeCreateNewRocks", "Time between creation in ms: ", CStr(timeCreateNewRocks), -1)
            mMenu.addItem("radiusMinDist", "Meteor spawn Min. dist.: ", CStr(radiusMinDist), -1)
            mMenu.addItem("radiusMaxDist", "Meteor spawn Max. dist.: ", CStr(radiusMaxDist), -1)
            mMenu.addItem("heightOfGround", "Meteor spawn Height above ground: ", CStr(heightOfGround), -1)
            mMenu.addItem("close", "Close", "", -1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hotkeys are checked first, then the menu gets the key; each selected setting is changed in
    ''' the field, shown in the menu and written to the ini in that order.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Dim newMin As Integer
        Dim newMax As Integer
        Dim newTime As Integer
        Dim newRadiusMin As Integer
        Dim newRadiusMax As Integer
        Dim newHeight As Integer

        If e.KeyCode = mShowMenuHotkey Then
            ' With a second key configured, the menu opens or closes only while that key is also
            ' held.
            If mShowMenuHotkeyTwo = Keys.None OrElse _iskeyPressed(mShowMenuHotkeyTwo) Then
                If mMenu.bMenuOn Then mMenu.closeMenu() Else mMenu.showMenu()
            End If
        End If
        If e.KeyCode = mToggleHotkey Then

            toggleIt()

        End If

        ' While the menu is collecting typed input the key is not passed to it, though the two
        ' hotkey checks above have already run.
        If mMenu.userInputInProgress() Then
            Return
        End If
        If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
            ' End menu was selected
            If mMenu.selectedItem().name = "close" Then
                Return
            End If

            If mMenu.selectedItem().name = "toggle" Then

                toggleIt()
                mMenu.closeMenu()
            ElseIf mMenu.selectedItem().name = "preset1" Then
                ' Preset 1 repeats the field defaults; each preset writes six values to the ini
                ' and then refreshes the six matching menu items.
                minRocksPerCreation = 0
                maxRocksPerCreation = 4
                timeCreateNewRocks = 500
                radiusMinDist = 20
                radiusMaxDist = 85
                heightOfGround = 210

                mIni.WriteINI("minRocksPerCreation", "general", CStr(minRocksPerCreation))
                mIni.WriteINI("maxRocksPerCreation", "general", CStr(maxRocksPerCreation))
                mIni.WriteINI("timeCreateNewRocks", "general", CStr(timeCreateNewRocks))
                mIni.WriteINI("radiusMinDist", "general", CStr(radiusMinDist))
                mIni.WriteINI("radiusMaxDist", "general", CStr(radiusMaxDist))
                mIni.WriteINI("heightOfGround", "general", CStr(heightOfGround))

                mMenu.findItem("minRocksPerCreation").value = CStr(minRocksPerCreation)
                mMenu.findItem("maxRocksPerCreation").value = CStr(maxRocksPerCreation)
                mMenu.findItem("timeCreateNewRocks").value = CStr(timeCreateNewRocks)
                mMenu.findItem("radiusMinDist").value = CStr(radiusMinDist)
                mMenu.findItem("radiusMaxDist").value = CStr(radiusMaxDist)
                mMenu.findItem("heightOfGround").value = CStr(heightOfGround)
                GTA.UI.ShowSubtitle("Preset 1 loaded...")
            ElseIf mMenu.selectedItem().name = "preset2" Then
                minRocksPerCreation = 1
                maxRocksPerCreation = 10
                timeCreateNewRocks = 2000
                radiusMinDist = 25
                radiusMaxDist = 100
                heightOfGround = 250

                mIni.WriteINI("minRocksPerCreation", "general", CStr(minRocksPerCreation))
                mIni.WriteINI("maxRocksPerCreation", "general", CStr(maxRocksPerCreation))
                mIni.WriteINI("timeCreateNewRocks", "general", CStr(timeCreateNewRocks))
                mIni.WriteINI("radiusMinDist", "general", CStr(radiusMinDist))
                mIni.WriteINI("radiusMaxDist", "general", CStr(radiusMaxDist))
                mIni.WriteINI("heightOfGround", "general", CStr(heightOfGround))

                mMenu.findItem("minRocksPerCreation").value = CStr(minRocksPerCreation)
                mMenu.findItem("maxRocksPerCreation").value = CStr(maxRocksPerCreation)
                mMenu.findItem("timeCreateNewRocks").value = CStr(timeCreateNewRocks)
                mMenu.findItem("radiusMinDist").value = CStr(radiusMinDist)
                mMenu.findItem("radiusMaxDist").value = CStr(radiusMaxDist)
                mMenu.findItem("heightOfGround").value = CStr(heightOfGround)
                GTA.UI.ShowSubtitle("Preset 2 loaded...")
            ElseIf mMenu.selectedItem().name = "preset3" Then
                minRocksPerCreation = 5
                maxRocksPerCreation = 20
                timeCreateNewRocks = 5000
                radiusMinDist = 25
                radiusMaxDist = 200
                heightOfGround = 300

                mIni.WriteINI("minRocksPerCreation", "general", CStr(minRocksPerCreation))
                mIni.WriteINI("maxRocksPerCreation", "general", CStr(maxRocksPerCreation))
                mIni.WriteINI("timeCreateNewRocks", "general", CStr(timeCreateNewRocks))
                mIni.WriteINI("radiusMinDist", "general", CStr(radiusMinDist))
                mIni.WriteINI("radiusMaxDist", "general", CStr(radiusMaxDist))
                mIni.WriteINI("heightOfGround", "general", CStr(heightOfGround))

                mMenu.findItem("minRocksPerCreation").value = CStr(minRocksPerCreation)
                mMenu.findItem("maxRocksPerCreation").value = CStr(maxRocksPerCreation)
                mMenu.findItem("timeCreateNewRocks").value = CStr(timeCreateNewRocks)
                mMenu.findItem("radiusMinDist").value = CStr(radiusMinDist)
                mMenu.findItem("radiusMaxDist").value = CStr(radiusMaxDist)
                mMenu.findItem("heightOfGround").value = CStr(heightOfGround)
                GTA.UI.ShowSubtitle("Preset 3 loaded...")
            ElseIf mMenu.selectedItem().name = "loadscene" Then
                ' Sets a thunderstorm and 20:00, then closes the menu; nothing is saved to the
                ' ini.
                GTA.World.Weather = Weather.ThunderStorm
                Dim tstHour As New TimeSpan(20, 0, 0)
                GTA.World.CurrentDayTime = tstHour
                GTA.UI.ShowSubtitle("The end is near...")
                mMenu.closeMenu()
            ElseIf mMenu.selectedItem().name = "bCreatePiecesAfterExp" Then
                ' Each boolean item flips its flag, shows the new True/False text and stores it
                ' with WriteINIBool.
                bCreatePiecesAfterExp = Not bCreatePiecesAfterExp
                mMenu.selectedItem().value = CStr(bCreatePiecesAfterExp)
                mIni.WriteINIBool("bCreatePiecesAfterExp", "general", bCreatePiecesAfterExp)
            ElseIf mMenu.selectedItem().name = "bUseFireFXOnfall" Then
                bUseFireFXOnfall = Not bUseFireFXOnfall
                mMenu.selectedItem().value = CStr(bUseFireFXOnfall)
                mIni.WriteINIBool("bUseFireFXOnfall", "general", bUseFireFXOnfall)
            ElseIf mMenu.selectedItem().name = "bUseFireFX2Onfall" Then
                bUseFireFX2Onfall = Not bUseFireFX2Onfall
                mMenu.selectedItem().value = CStr(bUseFireFX2Onfall)
                mIni.WriteINIBool("bUseFireFX2Onfall", "general", bUseFireFX2Onfall)
            ElseIf mMenu.selectedItem().name = "bStopOnPlayerDeath" Then
                bStopOnPlayerDeath = Not bStopOnPlayerDeath
                mMenu.selectedItem().value = CStr(bStopOnPlayerDeath)
                mIni.WriteINIBool("bStopOnPlayerDeath", "general", bStopOnPlayerDeath)
            ElseIf mMenu.selectedItem().name = "bKeepRocks" Then
                bKeepRocks = Not bKeepRocks
                mMenu.selectedItem().value = CStr(bKeepRocks)
                mIni.WriteINIBool("bKeepRocks", "general", bKeepRocks)
            ElseIf mMenu.selectedItem().name = "bCreateDistantRocks" Then
                bCreateDistantRocks = Not bCreateDistantRocks
                mMenu.selectedItem().value = CStr(bCreateDistantRocks)
                mIni.WriteINIBool("bCreateDistantRocks", "general", bCreateDistantRocks)
            ElseIf mMenu.selectedItem().name = "bUseExtraExplosionFX" Then
                bUseExtraExplosionFX = Not bUseExtraExplosionFX
                mMenu.selectedItem().value = CStr(bUseExtraExplosionFX)
                mIni.WriteINIBool("bUseExtraExplosionFX", "general", bUseExtraExplosionFX)
            ElseIf mMenu.selectedItem().name = "bDrawLight" Then
                bDrawLight = Not bDrawLight
                mMenu.selectedItem().value = CStr(bDrawLight)
                mIni.WriteINIBool("bDrawLight", "general", bDrawLight)
            ElseIf mMenu.selectedItem().name = "minRocksPerCreation" Then
                ' Clamped to 0..maxRocksPerCreation; with max 4, typing 9 stores 4 and typing -3
                ' stores 0.
                newMin = mMenu.getUserInp_Integer(minRocksPerCreation, "", CStr(minRocksPerCreation), 10)
                If newMin < 0 Then
                    newMin = 0
                ElseIf newMin > maxRocksPerCreation Then
                    newMin = maxRocksPerCreation
                End If
                minRocksPerCreation = newMin
                mMenu.selectedItem().value = CStr(minRocksPerCreation)
                mIni.WriteINI("minRocksPerCreation", "general", CStr(minRocksPerCreation))
            ElseIf mMenu.selectedItem().name = "maxRocksPerCreation" Then

                ' A value below the current minimum becomes minimum + 1, e.g. min 5 and input 3
                ' gives 6; negatives become 0 first.
                newMax = mMenu.getUserInp_Integer(maxRocksPerCreation, "", CStr(maxRocksPerCreation), 10)

                If newMax < 0 Then
                    newMax = 0
                ElseIf newMax < minRocksPerCreation Then
                    newMax = minRocksPerCreation + 1
                End If
                maxRocksPerCreation = newMax
                mMenu.selectedItem().value = CStr(maxRocksPerCreation)
                mIni.WriteINI("maxRocksPerCreation", "general", CStr(maxRocksPerCreation))
            ElseIf mMenu.selectedItem().name = "timeCreateNewRocks" Then

                ' Values under 100 ms are raised to 100.
                newTime = mMenu.getUserInp_Integer(timeCreateNewRocks, "", CStr(timeCreateNewRocks), 10)

                If newTime < 100 Then
                    newTime = 100
                End If
                timeCreateNewRocks = newTime
                mMenu.selectedItem().value = CStr(timeCreateNewRocks)
                mIni.WriteINI("timeCreateNewRocks", "general", CStr(timeCreateNewRocks))
            ElseIf mMenu.selectedItem().name = "radiusMinDist" Then
                ' Negative input becomes 0 and anything above radiusMaxDist becomes radiusMaxDist.
                newRadiusMin = mMenu.getUserInp_Integer(radiusMinDist, "", CStr(radiusMinDist), 10)
                If newRadiusMin < 0 Then
                    newRadiusMin = 0
                End If
                If newRadiusMin > radiusMaxDist Then
                    newRadiusMin = radiusMaxDist
                End If
                radiusMinDist = newRadiusMin
                mMenu.selectedItem().value = CStr(radiusMinDist)
                mIni.WriteINI("radiusMinDist", "general", CStr(radiusMinDist))
            ElseIf mMenu.selectedItem().name = "radiusMaxDist" Then
                ' Input below radiusMinDist becomes radiusMinDist + 1 before the zero floor, e.g.
                ' min 20 and input 5 gives 21.
                newRadiusMax = mMenu.getUserInp_Integer(radiusMaxDist, "", CStr(radiusMaxDist), 10)
                If newRadiusMax < radiusMinDist Then
                    newRadiusMax = radiusMinDist + 1
                End If
                If newRadiusMax < 0 Then
                    newRadiusMax = 0
                End If
                radiusMaxDist = newRadiusMax
                mMenu.selectedItem().value = CStr(radiusMaxDist)
                mIni.WriteINI("radiusMaxDist", "general", CStr(radiusMaxDist))
            ElseIf mMenu.selectedItem().name = "heightOfGround" Then
                ' Heights under 50 are raised to 50.
                newHeight = mMenu.getUserInp_Integer(heightOfGround, "", CStr(heightOfGround), 10)
                If newHeight < 50 Then
                    newHeight = 50
                End If
                heightOfGround = newHeight
                mMenu.selectedItem().value = CStr(heightOfGround)
                mIni.WriteINI("heightOfGround", "general", CStr(heightOfGround))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flips the rain on or off; both paths reset the saved player position and the plane timer so
    ''' the first tick after a toggle measures from now.
    ''' </summary>
    Private Sub toggleIt()
        bActive = Not bActive
        mLastPlayerPos = GTA.Game.Player.Character.Position
        mLastPlaneSpawn = DateAndTime.Now
        If bActive Then
            mReactedPeds.Clear()
            ' mReactedPeds is cleared first so every nearby ped reacts again on activation.
            makePedsReact()
            ' Pushes the first rocks 25 m farther out; createRocks reduces this by 0.1 per rock.
            mExtraDistance = 25

            Dim entother As Model = New Model("mammatus")
            entother.Request()

            ' Any plane of this model within 25 m of the fixed spawn point is moved 50 m below the
            ' world origin and released before a new one is placed there; exceptions from a stale
            ' handle are swallowed per vehicle.
            Dim vehs1 As Vehicle() = GTA.World.GetAllVehicles(entother)
            For i As Integer = 0 To vehs1.Length - 1

                Dim parkedPlane As Vehicle = vehs1(i)

                Try
                    If Exists(parkedPlane) AndAlso parkedPlane.Position.DistanceTo(New Vector3(-962, -3020, 14)) < 25 Then
                        parkedPlane.Position = Vector3.WorldDown * 50
                        parkedPlane.MarkAsNoLongerNeeded()
                    End If
                Catch
                End Try
            Next

            ' A fresh plane is created at that point on every activation and given a blip with
            ' sprite 423.
            Dim v As Vehicle = GTA.World.CreateVehicle(entother, New Vector3(-962, -3020, 14), 50)
            If Exists(v) Then
                v.PlaceOnGround()

                Dim bv As Blip = v.AddBlip()
                If blipExists(bv) Then
                    bv.Sprite = CType(423, BlipSprite)
                End If
            End If
        End If
    End Sub

    Private Sub Form_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp

    End Sub

    ''' <summary>
    ''' Order per tick: init gate, train movers, entity expiry, then (while active) death check,
    ''' planes and rock batches, followed by ticking all rocks, ped reactions, shared-ini poll, menu
    ''' drawing and the counter step.
    ''' </summary>
    Private Sub Form_Tick(sender As Object, e As EventArgs) Handles Me.Tick

        If Not isDllInitialized() Then
            Return
        End If

        ' Train movers tick only when the counter is 0, 500 or 1000 in its cycle.
        If mTickCounter Mod 500 = 0 Then
            tickTrainMovers()
        End If
        ' Runs backwards because TNoLongerNeeded.tick can remove its own entry from the list.
        For i As Integer = mNoLongerNeeded.Count - 1 To 0 Step -1
            mNoLongerNeeded.Item(i).tick()
        Next
        If bActive Then
            ' Toggling off here still lets the rock loop below finish the rocks already falling.
            If bStopOnPlayerDeath AndAlso GTA.Game.Player.Character.IsDead Then
                toggleIt()
            End If

            ' Plane models are requested once, the first time the rain is active.
            If mPlaneModels.Count = 0 Then
                Dim entother As Model

                entother = New Model("cuban800")
                entother.Request()
                mPlaneModels.Add(entother.Hash)

                entother = New Model("duster")
                entother.Request()
                mPlaneModels.Add(entother.Hash)

                entother = New Model("mammatus")
                entother.Request()
                mPlaneModels.Add(entother.Hash)
            End If
            ' At most one plane every 15 seconds; the timer resets even when no plane ends up
            ' being created.
            If DateAndTime.Now.Subtract(mLastPlaneSpawn).TotalSeconds > 15 Then
                mLastPlaneSpawn = DateAndTime.Now

                Dim pedModel As Model = Nothing
                ' The pilot copies the model of the first existing ped within 50 m; with no such
                ' ped, no plane spawns.
                Dim nearPeds As Ped() = GTA.World.GetNearbyPeds(GTA.Game.Player.Character, 50.0F)
                For i As Integer = 0 To nearPeds.Length - 1
                    Dim nearPed As Ped = nearPeds(i)
                    Try
                        If Exists(nearPed) Then
                            pedModel = nearPed.Model
                            Exit For
                        End If
                    Catch
                    End Try

                Next
                If pedModel <> Nothing Then
                    ' Created at getCreationPos(15, 15) facing the camera's heading, then moved
                    ' into place once the pilot exists.
                    Dim v1 As Vehicle = GTA.World.CreateVehicle(mPlaneModels.Item(mRandom.Next(0, mPlaneModels.Count)), getCreationPos(15, 15), CSng(directionToHeading(GameplayCamera.Direction)))
                    If Exists(v1) Then
                        v1.PlaceOnGround()

                        ' The pilot is placed in seat -1 using the borrowed ped model.
                        Dim p1 As Ped = [Function].Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, v1, 26, pedModel.Hash, -1, True, True)
                        If Exists(p1) Then
                            ' Puts the plane about 75 m behind the camera, within 20 m sideways,
                            ' 35 m above the player, nose pitched to -25 degrees.
                            Dim pPos As Vector3 = GameplayCamera.Position.Around(20.0F) - (GameplayCamera.Direction * 75.0F)
                            pPos.Z = GTA.Game.Player.Character.Position.Z + 35
                            v1.EngineRunning = True
                            v1.Position = pPos
                            Dim rot As Vector3 = v1.Rotation
                            rot.X = -25.0F
                            v1.Rotation = rot

                            ' The flight target is 500 m ahead of the camera and 5 m above the
                            ' plane's start height.
                            Dim tPosFly As Vector3 = GameplayCamera.Position + (GameplayCamera.Direction * 500.0F)
                            tPosFly.Z = v1.Position.Z + 5
                            p1.AlwaysKeepTask = True
                            ' Speed cap 200 with engine power 10 and torque 2 lets the plane keep
                            ' up with the plane mission's speed of 100.
                            [Function].Call(Hash.SET_ENTITY_MAX_SPEED, v1, 200.0)
                            [Function].Call(Hash._SET_VEHICLE_ENGINE_POWER_MULTIPLIER, v1, 10.0)
                            [Function].Call(Hash._SET_VEHICLE_ENGINE_TORQUE_MULTIPLIER, v1, 2.0)
                            [Function].Call(Hash.TASK_PLANE_MISSION, p1, v1, 0, 0, tPosFly.X, tPosFly.Y, tPosFly.Z, 4, 100.0F, 50.0F, -1.0F, 200, 200)
                            v1.Speed = 50.0F

                            ' The constructor registers itself in mNoLongerNeeded, so the local is
                            ' never read; pilot and plane are released after 25 seconds.
                            Dim p1_nlt As New TNoLongerNeeded(p1, 25000)
                        End If
                        Dim v1_nlt As New TNoLongerNeeded(v1, 25000)
                    End If
                End If
            End If

            ' One rock batch per timeCreateNewRocks milliseconds.
            If DateAndTime.Now.Subtract(mLastRockCreation).TotalMilliseconds > timeCreateNewRocks Then
                mLastRockCreation = DateAndTime.Now
                ' Calls a native by its raw hash with each of the four effect asset names, yields
                ' a frame, then asks the helper to request the same assets that TMeteor.startFX
                ' and detonate use.
                [Function].Call(CType(&H88C6814073DD4A73UL, Hash), "scr_exile1")
                [Function].Call(CType(&H88C6814073DD4A73UL, Hash), "scr_agencyheistb")
                [Function].Call(CType(&H88C6814073DD4A73UL, Hash), "scr_exile2")
                [Function].Call(CType(&H88C6814073DD4A73UL, Hash), "scr_oddjobtraffickingair")
                Wait(0)
                ptfx_requestAsset("scr_exile1")
                ptfx_requestAsset("scr_agencyheistb")
                ptfx_requestAsset("scr_exile2")
                ptfx_requestAsset("scr_oddjobtraffickingair")

                ' The rock model lists are filled once: one big meteor model, four boulders in
                ' both mRockModels and mBoulderHashes, and seven models by hash in both
                ' mRockModels and mPieceModels.
                If mRockModels.Count = 0 Then
                    Dim mdl As New Model("prop_asteroid_01")
                    mdl.Request()
                    mBigMeteorHashes.Add(mdl.Hash)

                    mdl = New Model("prop_test_boulder_01")
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mBoulderHashes.Add(mdl.Hash)
                    mdl = New Model("prop_test_boulder_02")
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mBoulderHashes.Add(mdl.Hash)
                    mdl = New Model("prop_test_boulder_03")
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mBoulderHashes.Add(mdl.Hash)
                    mdl = New Model("prop_test_boulder_04")
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mBoulderHashes.Add(mdl.Hash)

                    mdl = New Model(-1714089399)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(-432178804)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(-1204312266)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(-1625949270)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(-1053433850)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(-1119102666)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)
                    mdl = New Model(2139496847)
                    mdl.Request()
                    mRockModels.Add(mdl)
                    mPieceModels.Add(mdl)

                End If

                ' Distant rocks are topped up before the normal batch and only while fewer than
                ' two are alive.
                If bCreateDistantRocks AndAlso mDistantRocks.Count < 2 Then createRocks(True)

                createRocks(False)
            End If

            ' Saved after the batch so the next batch's velocity estimate covers one tick of
            ' movement.
            mLastPlayerPos = GTA.Game.Player.Character.Position
        End If

        ' Any exception from a rock, including the one it throws when done, leads to detonate
        ' (which does nothing for a rock that has already detonated), remove and RemoveAt. The
        ' loop runs backwards so RemoveAt keeps the lower indexes valid.
        For i As Integer = mRocks.Count - 1 To 0 Step -1

            Try
                Dim rock As TMeteor = mRocks.Item(i)
                rock.tick()
            Catch ex As Exception
                mRocks.Item(i).detonate()
                mRocks.Item(i).remove()
                mRocks.RemoveAt(i)
            End Try
        Next
        ' Peds re-react at counter values 0 and 1000, and only while some rock exists.
        If mRocks.Count > 0 Then
            If mTickCounter Mod 1000 = 0 Then
                makePedsReact()
            End If
        End If
        updateScriptName()
        mMenu.menuTick()

        ' mInterval is 5, so after 1000 the sum is 1005 and the next line wraps it to 0.
        mTickCounter += mInterval

        If mTickCounter > 1000 Then mTickCounter = 0
    End Sub

    ''' <summary>
    ''' First scans mRocks for a big meteor. The reacted list is cleared when a big meteor appears
    ''' and again when none is left, so each change in that state lets the same peds react anew.
    ''' Then it tasks nearby peds not yet in the list.
    ''' </summary>
    Private Sub makePedsReact()
        Dim bBigMeteor As Boolean = False
        Dim bigMeteor As Entity = Nothing

        For Each rock As TMeteor In mRocks
            Try
                ' The loop stops at the first big meteor found; that one is the target peds look
                ' at.
                If mBigMeteorHashes.Contains(rock.obj.Model.Hash) Then
                    bBigMeteor = True
                    If Not bBigMeteorActive Then
                        mReactedPeds.Clear()
                        bBigMeteorActive = True
                    End If
                    bigMeteor = rock.obj
                    Exit For
                End If
            Catch
            End Try
        Next

        If Not bBigMeteor AndAlso bBigMeteorActive Then
            bBigMeteorActive = False
            mReactedPeds.Clear()
        End If

        Dim nearPeds As Ped() = GTA.World.GetNearbyPeds(GTA.Game.Player.Character, 50.0F)
        For i As Integer = 0 To nearPeds.Length - 1
            Dim nearPed As Ped = nearPeds(i)
            Try
                ' Skips the player, dead peds and peds with MaxHealth of 200 or more.
                If Exists(nearPed) AndAlso nearPed.IsAlive AndAlso nearPed.MaxHealth < 200 AndAlso nearPed.Handle <> GTA.Game.Player.Character.Handle Then
                    If Not mReactedPeds.Contains(nearPed.Handle) Then
                        mReactedPeds.Add(nearPed.Handle)
                        ' Keeping only the last 25 handles means a ped dropped from the front can
                        ' be picked again later.
                        If mReactedPeds.Count > 25 Then mReactedPeds.RemoveAt(0)
                        nearPed.Task.ClearAll()
                        nearPed.Task.ClearSecondary()
                        ' AlwaysKeepTask is set False then True after clearing tasks, so the new
                        ' task below is kept.
                        nearPed.AlwaysKeepTask = False
                        nearPed.AlwaysKeepTask = True
                        ' First match wins: drivers cruise at 80 when no big meteor exists; with
                        ' one, peds look and turn toward it; otherwise 20% cower for 10 s and the
                        ' rest flee for 60 s unless already fleeing.
                        If Not bBigMeteor AndAlso Exists(nearPed.CurrentVehicle) Then
                            nearPed.Task.CruiseWithVehicle(nearPed.CurrentVehicle, 80.0F)
                        ElseIf bBigMeteor AndAlso Exists(bigMeteor) Then
                            nearPed.Task.LookAt(bigMeteor)
                            nearPed.Task.TurnTo(bigMeteor)
                        ElseIf mRandom.NextDouble() < 0.2 Then
                            nearPed.Task.Cower(10000)
                        ElseIf Not [Function].Call(Of Boolean)(Hash.IS_PED_FLEEING, nearPed) Then
                            nearPed.Task.FleeFrom(nearPed.Position, 60000)
                        End If
                        ' Screams play for every reacting ped except while a big meteor exists.
                        If Not bBigMeteor Then playScream(nearPed)
                    End If
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Spawns one batch of falling props. Each prop is created, moved to a start point based on the
    ''' player, the camera and a spawn distance, given speed caps and wrapped in a TMeteor aimed at
    ''' a destination. With bDistant set it makes far, high rocks instead.
    ''' </summary>
    Private Sub createRocks(Optional bDistant As Boolean = False)
        ' Next excludes the upper bound and the loop includes rockCount, so min 1 and max 10 give
        ' 2–10 rocks.
        Dim rockCount As Short = CShort(mRandom.Next(minRocksPerCreation, maxRocksPerCreation))
        For i As Short = 0 To rockCount
            ' No rocks at all for 3 seconds after a big meteor, and this returns from the whole
            ' batch, not one rock.
            If DateAndTime.Now.Subtract(mBigMeteorCreated).TotalMilliseconds < 3000 Then
                Return
            End If
            Dim bBig As Boolean = False
            Dim rock As Prop
            ' A big meteor replaces the current rock whenever the delay has passed, in normal and
            ' distant batches alike, and restarts both big-meteor timers.
            If DateAndTime.Now.Subtract(mLastBigMeteor).TotalMilliseconds > mBigMeteorDelay Then
                mLastBigMeteor = DateAndTime.Now
                mBigMeteorDelay = mRandom.Next(15000, 20000)
                If bIsOnline Then
                    rock = createProp(mBigMeteorHashes(mRandom.Next(0, mBigMeteorHashes.Count)), getCreationPos(15, 15), False, True, bIsOnline)
                Else
                    rock = GTA.World.CreateProp(mBigMeteorHashes(mRandom.Next(0, mBigMeteorHashes.Count)), getCreationPos(15, 15), False, False)
                End If
                bBig = True
                mBigMeteorCreated = DateAndTime.Now
            Else
                If bIsOnline Then
                    Dim rockModel As Model = mRockModels(mRandom.Next(0, mRockModels.Count))
                    rock = createProp(rockModel.Hash, getCreationPos(15, 15), False, True, bIsOnline)
                Else
                    Dim rockModel As Model = mRockModels(mRandom.Next(0, mRockModels.Count))
                    rock = GTA.World.CreateProp(rockModel.Hash, getCreationPos(15, 15), False, False)
                End If
            End If

            If Exists(rock) Then
                ' Distance rolls from radiusMinDist up to radiusMaxDist - 1, plus the decaying
                ' mExtraDistance, e.g. 50 + 25 = 75 right after activation.
                Dim dist As Double = mRandom.Next(radiusMinDist, radiusMaxDist)
                Dim height As Integer = heightOfGround
                dist += mExtraDistance
                If mExtraDistance > 0 Then
                    mExtraDistance -= 0.1
                    If mExtraDistance < 0 Then mExtraDistance = 0
                End If
                ' Distant rocks override that distance with 500–599 m and start 1000 m up;
                ' mExtraDistance has still been reduced for them.
                If bDistant Then
                    dist = mRandom.Next(500, 600)
                    height = 1000
                End If

                Dim camDir As Vector3 = GameplayCamera.Direction
                Dim playerVel As Vector3 = GTA.Game.Player.Character.Velocity
                ' With reported speed under 1, motion is estimated as the displacement since the
                ' last tick times 40; moving 0.5 m in a tick gives a vector of length 20.
                If playerVel.Length() < 1 Then playerVel = Vector3.Normalize(GTA.Game.Player.Character.Position - mLastPlayerPos) * mLastPlayerPos.DistanceTo(GTA.Game.Player.Character.Position) * 40.0F
                If Exists(GTA.Game.Player.Character.CurrentVehicle) Then
                    playerVel = GTA.Game.Player.Character.CurrentVehicle.Velocity
                    ' The camera offset is doubled in vehicles over 25, in aircraft over 10, and
                    ' on foot over 15 or while attached, so rocks start farther ahead of fast
                    ' players.
                    If playerVel.Length() > 25 OrElse (playerVel.Length() > 10 AndAlso (GTA.Game.Player.Character.CurrentVehicle.Model.IsHelicopter OrElse GTA.Game.Player.Character.CurrentVehicle.Model.IsPlane)) Then camDir *= 2.0F
                Else
                    If playerVel.Length() > 15 OrElse GTA.Game.Player.Character.IsAttached() Then camDir *= 2.0F
                End If
                ' Flattened so the forward offset never changes the spawn height.
                camDir.Z = 0

                Dim targetVeh As Vehicle = Nothing
                If playerVel.Length() > 3 OrElse Not GTA.Game.Player.Character.IsRagdoll Then mLastPlayerMoving = DateAndTime.Now
                ' Spawn distance is halved once mLastPlayerMoving is more than 10 s old, e.g. 80
                ' becomes 40.
                If DateAndTime.Now.Subtract(mLastPlayerMoving).TotalMilliseconds > 10000 Then dist *= 0.5

                If Not bBig Then
                    ' Only the first ordinary rock of a batch may target a vehicle, and only while
                    ' the player moves faster than 5.
                    If Not bDistant AndAlso i = 0 AndAlso playerVel.Length() > 5 Then
                        Dim nearVehs As Vehicle() = GTA.World.GetNearbyVehicles(GTA.Game.Player.Character, 75.0F)
                        For j As Integer = 0 To nearVehs.Length - 1
                            Dim nearVeh As Vehicle = nearVehs(j)
                            Try
                                ' The target is the first on-screen vehicle moving faster than 1
                                ' and farther than max(25, player speed), e.g. beyond 30 m at
                                ' speed 30.
                                If Exists(nearVeh) AndAlso nearVeh.IsOnScreen AndAlso nearVeh.Speed > 1 AndAlso nearVeh.Position.DistanceTo(GTA.Game.Player.Character.Position) > System.Math.Max(25.0F, playerVel.Length()) Then
                                    targetVeh = nearVeh
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                        If Exists(targetVeh) Then
                            ' Starts over the target, offset by its velocity and 150–199 m up, so
                            ' the rock leads the moving vehicle.
                            rock.Position = targetVeh.Position.Around(CSng(dist)) + targetVeh.Velocity + Vector3.WorldUp * CSng(mRandom.Next(150, 200))
                        Else
                            ' Two nested Around calls each scatter by dist around a point shifted
                            ' by the player's motion and 10 m of camera direction (15 m below);
                            ' the height is 80–100% of heightOfGround.
                            Dim aroundPos As Vector3 = GTA.Game.Player.Character.Position.Around(CSng(dist)) + playerVel + camDir * 10.0F
                            rock.Position = aroundPos.Around(CSng(dist)) + Vector3.WorldUp * CSng(mRandom.Next(CInt(height * 0.8), height))
                        End If
                    ElseIf Not bDistant Then
                        Dim aroundPos As Vector3 = GTA.Game.Player.Character.Position.Around(CSng(dist)) + playerVel + camDir * 15.0F
                        rock.Position = aroundPos.Around(CSng(dist)) + Vector3.WorldUp * CSng(mRandom.Next(CInt(height * 0.8), height))
                    Else
                        ' Distant rocks start dist metres along the camera direction, scattered by
                        ' half that, at the full height.
                        Dim aroundPos As Vector3 = GTA.Game.Player.Character.Position + playerVel + camDir * CSng(dist)
                        rock.Position = aroundPos.Around(CSng(dist * 0.5)) + Vector3.WorldUp * CSng(height)
                    End If
                Else
                    targetVeh = Nothing
                    ' A big meteor starts 700 m along the flattened camera direction (doubled when
                    ' moving fast) and 500 m up, within 12.5 m.
                    Dim aroundPos As Vector3 = GTA.Game.Player.Character.Position + camDir * 700.0F
                    rock.Position = aroundPos.Around(12.5F) + Vector3.WorldUp * 500.0F
                    [Function].Call(Hash.SET_ENTITY_MAX_SPEED, rock, 250.0)
                End If

                ' LOD distance is set 5% beyond the current camera distance so the rock stays
                ' drawn at spawn.
                Dim lodDist As Integer = CInt(rock.Position.DistanceTo(GameplayCamera.Position) * 1.05)
                [Function].Call(Hash.SET_ENTITY_LOD_DIST, rock, lodDist)
                If bDistant Then
                    [Function].Call(Hash.SET_ENTITY_MAX_SPEED, rock, 150.0)
                ElseIf Not bBig Then
                    [Function].Call(Hash.SET_ENTITY_MAX_SPEED, rock, mDefaultMaxSpeed)
                End If

                ' Destinations: big meteors aim within 25 m of a point 150 m ahead of the player;
                ' targeted rocks aim within 3 m of the vehicle; other rocks aim 5 m under the
                ' ground beneath a scattered point, and distant ones 500 m under it, so the path
                ' keeps going down past the surface.
                If bBig Then
                    mRocks.Add(New TMeteor(rock, (GTA.Game.Player.Character.Position + camDir * 150.0F).Around(25.0F)))
                ElseIf Not bDistant Then
                    If Exists(targetVeh) Then
                        mRocks.Add(New TMeteor(rock, targetVeh.Position.Around(3.0F)))
                    Else
                        mRocks.Add(New TMeteor(rock, getGroundPos(rock.Position.Around(CSng(dist)) + Vector3.WorldUp * CSng(mRandom.Next(CInt(height * 0.8), height))) + Vector3.WorldDown * 5.0F))
                    End If
                Else
                    mRocks.Add(New TMeteor(rock, getGroundPos(rock.Position.Around(100.0F)) + Vector3.WorldDown * 500.0F))
                End If
                ' The cap set on the entity is mirrored into TMeteor.maxSpeed, which its tick
                ' re-applies every frame.
                If bDistant Then
                    mRocks(mRocks.Count - 1).maxSpeed = 150
                    mDistantRocks.Add(mRocks(mRocks.Count - 1).obj.Handle)
                End If
                If bBig Then mRocks(mRocks.Count - 1).maxSpeed = 250
            End If
        Next
    End Sub

    ''' <summary>
    ''' Errors from one mover are swallowed so the rest still tick; TTrainMover.tick normally
    ''' handles its own removal.
    ''' </summary>
    Private Sub tickTrainMovers()
        For i As Integer = mTrainMovers.Count - 1 To 0 Step -1
            Try
                mTrainMovers(i).tick()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing online, and the same vehicle unchanged for non-train models or trains
    ''' already in mHandledTrains. Otherwise it rebuilds every train vehicle within 150 m and then
    ''' the hit one as new copies that carry the old look, velocity and killed occupants, each
    ''' driven by a TTrainMover. It yields with Wait while doing so.
    ''' </summary>
    Private Shared Function derailTrain(train As Vehicle) As Vehicle
        If bIsOnline Then
            Return Nothing
        End If
        Try
            If Not [Function].Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, train.Model.Hash) Then
                Return train
            End If
            If mHandledTrains.Contains(train.Handle) Then
                Return train
            End If
            ' Registered before any rebuild, so a blast reaching this train again while the copies
            ' are made returns early.
            mHandledTrains.Add(train.Handle)

            playSoundFromEntity(-1, "EXILE_3_LAND_ON_TRAIN_MASTER", train, "")
            playSoundFromEntity(-1, "CAR_DROP_WRAP", train, "")
            playSoundFromEntity(-1, "CRASH", train, "PAPARAZZO_03A")

            Dim vehModel As Model
            Dim vehPos As Vector3
            Dim vehHeading As Double
            Dim vehVelocity As Vector3
            Dim vehLivery As Integer
            Dim vehPrimColor As VehicleColor
            Dim vehSecColor As VehicleColor
            Dim vehCustomColorP As Color
            Dim vehCustomColorS As Color

            Dim peds As New List(Of Ped)
            Dim pedSeats As New List(Of VehicleSeat)

            ' Other carriages are found by distance and train model, since each is deleted and
            ' recreated separately from the hit vehicle.
            Dim nearVehs As Vehicle() = GTA.World.GetNearbyVehicles(train.Position, 150.0F)
            For i As Integer = 0 To nearVehs.Length - 1
                Dim wagon As Vehicle = nearVehs(i)
                Try
                    If Exists(wagon) AndAlso [Function].Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, wagon.Model.Hash) AndAlso wagon.Handle <> train.Handle Then
                        vehPos = wagon.Position
                        vehHeading = wagon.Heading
                        vehModel = wagon.Model
                        vehVelocity = wagon.Velocity
                        vehLivery = wagon.Livery
                        vehPrimColor = wagon.PrimaryColor
                        vehSecColor = wagon.SecondaryColor
                        vehCustomColorP = wagon.CustomPrimaryColor
                        vehCustomColorS = wagon.CustomSecondaryColor
                        peds.Clear()
                        pedSeats.Clear()
                        ' Occupants are hidden, frozen and dropped 5 m while the carriage is
                        ' replaced; peds and pedSeats are parallel lists matched by index.
                        Dim nearPeds As Ped() = GTA.World.GetNearbyPeds(train.Position, 100.0F)
                        For j As Integer = 0 To nearPeds.Length - 1
                            Dim ped1 As Ped = nearPeds(j)
                            Try
                                If Exists(ped1) AndAlso Exists(ped1.CurrentVehicle) AndAlso ped1.CurrentVehicle.Handle = wagon.Handle Then
                                    pedSeats.Add(getPedSeat(ped1))
                                    peds.Add(ped1)
                                    ped1.Task.ClearAllImmediately()
                                    ped1.FreezePosition = True
                                    ped1.IsVisible = False
                                    ped1.Position += Vector3.WorldDown * 5.0F
                                End If
                            Catch
                            End Try
                        Next
                        ' The carriage is detached from the train before it is deleted offline or
                        ' released online.
                        wagon.Detach()

                        If Not bIsOnline Then
                            wagon.Delete()
                        Else
                            wagon.MarkAsNoLongerNeeded()
                        End If

                        ' One frame is yielded after creation before the copy is set up.
                        Dim newWagon As Vehicle = createVehicle(vehModel.Hash, vehPos, vehHeading, True, bIsOnline)
                        Wait(0)

                        If Exists(newWagon) Then
                            newWagon.Livery = vehLivery
                            newWagon.PrimaryColor = vehPrimColor
                            newWagon.SecondaryColor = vehSecColor
                            newWagon.CustomPrimaryColor = vehCustomColorP
                            newWagon.CustomSecondaryColor = vehCustomColorS
                            For Each ped2 As Ped In peds
                                Try
                                    If Exists(ped2) Then
                                        ped2.FreezePosition = False
                                        ped2.IsVisible = True
                                        ' Each ped goes back into the seat it had in the old
                                        ' carriage and is then killed.
                                        [Function].Call(Hash.SET_PED_INTO_VEHICLE, ped2, newWagon, CInt(pedSeats(peds.IndexOf(ped2))))
                                        ped2.Kill()
                                    End If
                                Catch
                                End Try
                            Next
                            ' The copy gets a small downward push and the old velocity; its handle
                            ' is registered so later blasts skip it, and the TTrainMover
                            ' constructor adds itself to mTrainMovers.
                            newWagon.ApplyForce(Vector3.WorldDown)
                            newWagon.Velocity = vehVelocity

                            playSoundFromEntity(-1, "Crate_Land", newWagon, "FBI_05_SOUNDS")
                            playSoundFromEntity(-1, "CAR_DROP_WRAP", newWagon, "")
                            playSoundFromEntity(-1, "CRASH", newWagon, "PAPARAZZO_03A")

                            mHandledTrains.Add(newWagon.Handle)
                            Dim wagonMover As New TTrainMover(newWagon)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' The same save, hide, replace and restore steps now run for the train vehicle that
            ' was hit.
            vehModel = train.Model
            vehPos = train.Position
            vehHeading = train.Heading
            vehVelocity = train.Velocity
            vehLivery = train.Livery
            vehLivery = train.Livery
            vehPrimColor = train.PrimaryColor
            vehSecColor = train.SecondaryColor
            vehCustomColorP = train.CustomPrimaryColor
            vehCustomColorS = train.CustomSecondaryColor
            peds.Clear()
            pedSeats.Clear()
            Dim trainPeds As Ped() = GTA.World.GetNearbyPeds(train.Position, 100.0F)
            For j As Integer = 0 To trainPeds.Length - 1
                Dim ped1 As Ped = trainPeds(j)
                Try
                    If Exists(ped1) AndAlso Exists(ped1.CurrentVehicle) AndAlso ped1.CurrentVehicle.Handle = train.Handle Then
                        pedSeats.Add(getPedSeat(ped1))
                        peds.Add(ped1)
                        ped1.Task.ClearAllImmediately()
                        ped1.FreezePosition = True
                        ped1.IsVisible = False
                        ped1.Position += Vector3.WorldDown * 5.0F
                    End If
                Catch
                End Try
            Next
            train.Detach()

            If Not bIsOnline Then
                train.Delete()
                ' Offline, all remaining trains are also deleted after the hit one.
                [Function].Call(Hash.DELETE_ALL_TRAINS)
            Else
                train.MarkAsNoLongerNeeded()
            End If
            train.MarkAsNoLongerNeeded()

            ' The parameter is reassigned, so the caller receives the new copy (or a non-existing
            ' handle if creation failed).
            train = createVehicle(vehModel.Hash, vehPos, vehHeading, True, bIsOnline)
            Wait(10)

            If Exists(train) Then
                train.Livery = vehLivery
                train.PrimaryColor = vehPrimColor
                train.SecondaryColor = vehSecColor
                train.CustomPrimaryColor = vehCustomColorP
                train.CustomSecondaryColor = vehCustomColorS
                For Each ped2 As Ped In peds
                    Try
                        If Exists(ped2) Then
                            ped2.FreezePosition = False
                            ped2.IsVisible = True
                            [Function].Call(Hash.SET_PED_INTO_VEHICLE, ped2, train, CInt(pedSeats(peds.IndexOf(ped2))))
                            ped2.Kill()
                        End If
                    Catch
                    End Try
                Next
                train.ApplyForce(Vector3.WorldDown)
                train.Velocity = vehVelocity
                mHandledTrains.Add(train.Handle)
                Dim trainMover As New TTrainMover(train)
            End If

            ' Random trains are switched off for one frame and back on once the rebuild is done.
            [Function].Call(Hash.SET_RANDOM_TRAINS, False)
            Wait(0)
            [Function].Call(Hash.SET_RANDOM_TRAINS, True)

        Catch ex As Exception

        End Try

        Return train
    End Function

    ''' <summary>
    ''' One falling object: a rock, a big meteor or a big meteor's piece. It keeps a constant
    ''' direction and speed each tick, draws its lights and fire, and ends through detonate. After
    ''' that its tick throws so Form_Tick can drop it.
    ''' </summary>
    Private Class TMeteor
        Public obj As Prop = Nothing
        Private creationDate As DateTime
        Private bExploded As Boolean = False
        ''' <summary>
        ''' Not normalised for big-meteor pieces, whose direction is set by the creator after
        ''' construction.
        ''' </summary>
        Private moveDir As Vector3
        ''' <summary>
        ''' Particle handles are valid only after startFX; remove() stops them only when bFXPending
        ''' is False.
        ''' </summary>
        Private handlePtfxFall1 As Integer
        Private handlePtfxFall2 As Integer
        Private handlePtfxColl1 As Integer
        Private handlePtfxColl2 As Integer
        Private spawnPos As Vector3
        Private blipIndex As Integer
        Private rockBlip As Blip
        ''' <summary>
        ''' 1–2 for rocks and 4 for big meteors; it scales fall and explosion effects.
        ''' </summary>
        Private rockPtfxScale As Double = 1
        Public maxSpeed As Double = 80
        Private bFXPending As Boolean = True
        Private averageSpeed As Double
        ''' <summary>
        ''' Refreshed every tick while the rock is out of water, so its age measures how long the
        ''' rock has been submerged.
        ''' </summary>
        Private lastOutOfWaterTime As DateTime
        Private rotationAngle As Double = 0
        ''' <summary>
        ''' Degrees of spin per tick, 0.5–2.5, rolled once per rock.
        ''' </summary>
        Private rotationStep As Double = 1
        ''' <summary>
        ''' -666 means no forced vertical direction; pieces of a big meteor set -1 to curve their
        ''' path downward.
        ''' </summary>
        Private forcedDirZ As Double = -666

        ''' <summary>
        ''' Aims the object from its current position toward pDest, records the spawn point for the
        ''' stall check and sets the mass to 2500. The position must already be final when this
        ''' runs.
        ''' </summary>
        Public Sub New(o As Prop, pDest As Vector3)
            obj = o
            moveDir = Vector3.Normalize(pDest - obj.Position)

            creationDate = DateAndTime.Now
            rockPtfxScale = 1 + mRandom.NextDouble()

            bFXPending = True

            If mBigMeteorHashes.Contains(obj.Model.Hash) Then
                rockPtfxScale = 4
            End If
            spawnPos = obj.Position
            setEntityMass(obj, 2500)
            rotationStep = System.Math.Max(0.5, mRandom.NextDouble() * 2.5)
        End Sub

        ''' <summary>
        ''' Stops only the effects startFX could have started, removes any blip, drops a distant
        ''' handle, then deletes or releases the prop. Errors are swallowed.
        ''' </summary>
        Public Sub remove()
            Try
                If Not bFXPending Then

                    ' A big meteor's first trail is started regardless of the fall-FX setting, so
                    ' it is stopped regardless of it too.
                    If bUseFireFXOnfall OrElse mBigMeteorHashes.Contains(obj.Model.Hash) Then ptfx_stop(handlePtfxFall1)
                    If bUseFireFX2Onfall Then ptfx_stop(handlePtfxFall2)

                    If mBigMeteorHashes.Contains(obj.Model.Hash) Then
                        ptfx_stop(handlePtfxColl1)
                        ptfx_stop(handlePtfxColl2)
                    End If

                End If
                If blipExists(rockBlip) Then rockBlip.Remove()
                If Exists(obj) Then

                    If mDistantRocks.Contains(obj.Handle) Then mDistantRocks.Remove(obj.Handle)

                    ' Without bKeepRocks the rock is deleted offline. With it, the rock is deleted
                    ' only when more than 25 m from the camera and off screen, and released
                    ' otherwise so it stays visible.
                    If Not bKeepRocks Then
                        If Not bIsOnline Then
                            obj.Delete()
                        Else
                            obj.MarkAsNoLongerNeeded()
                        End If
                    Else
                        Dim rP As Vector3 = obj.Position
                        If rP.DistanceTo(GameplayCamera.Position) > 25 AndAlso Not obj.IsOnScreen Then
                            If Not bIsOnline Then
                                obj.Delete()
                            Else
                                obj.MarkAsNoLongerNeeded()
                            End If
                        Else
                            obj.MarkAsNoLongerNeeded()
                        End If
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Runs once, the first tick the rock is on screen. Ordinary rocks get up to two fire
        ''' effects by setting; big meteors always get three trails, at their top and 5.5 m to each
        ''' side.
        ''' </summary>
        Public Sub startFX()
            bFXPending = False
            Dim bBig As Boolean = mBigMeteorHashes.Contains(obj.Model.Hash)

            If bUseFireFXOnfall AndAlso Not bBig Then
                handlePtfxFall1 = ptfx_startOnEntity(obj, "scr_ex1_cargo_engine_trail", "scr_exile1", Vector3.RelativeBack * 3.5F, New Vector3(0, 0, 0), rockPtfxScale * 0.5)
            End If
            If bUseFireFX2Onfall AndAlso Not bBig Then
                handlePtfxFall2 = ptfx_startOnEntity(obj, "scr_ex2_jeep_engine_fire", "scr_exile2", Vector3.Zero, New Vector3(0, 0, 0), rockPtfxScale * 2)
            End If

            If bBig Then
                handlePtfxFall1 = ptfx_startOnEntity(obj, "scr_ex1_cargo_engine_trail", "scr_exile1", Vector3.RelativeTop * 2.0F, New Vector3(0, 0, 0), rockPtfxScale * 0.5)
                handlePtfxColl1 = ptfx_startOnEntity(obj, "scr_ex1_cargo_engine_trail", "scr_exile1", Vector3.RelativeLeft * 5.5F + Vector3.RelativeTop * 2.0F, New Vector3(0, 0, 0), rockPtfxScale * 0.5)
                handlePtfxColl2 = ptfx_startOnEntity(obj, "scr_ex1_cargo_engine_trail", "scr_exile1", Vector3.RelativeLeft * -5.5F + Vector3.RelativeTop * 2.0F, New Vector3(0, 0, 0), rockPtfxScale * 0.5)
            End If
        End Sub

        ''' <summary>
        ''' Advances one rock by a frame. Once it has detonated, it throws 50 ms later. The catch in
        ''' Form_Tick then removes it and drops it from mRocks (detonate does nothing a second
        ''' time), so the exception is how a finished rock leaves the list.
        ''' </summary>
        Public Sub tick()
            ' creationDate is reset by detonate, so the 50 ms is measured from the blast.
            If bExploded Then

                If DateAndTime.Now.Subtract(creationDate).TotalMilliseconds > 50 Then
                    Throw New Exception("done")
                End If
            Else
                Dim bBig As Boolean = mBigMeteorHashes.Contains(obj.Model.Hash)

                ' The vertical direction moves 1% of the remaining gap toward forcedDirZ per tick,
                ' e.g. 1.5 → 1.475 → about 1.450 toward -1.
                If Not (forcedDirZ = -666) Then
                    moveDir.Z = CSng(moveDir.Z + (forcedDirZ - moveDir.Z) * 0.01)
                End If
                ' Lights are drawn for big meteors always and for others when on screen or within
                ' 100 m of the camera, 10 m ahead of the rock; big meteors add brighter, wider
                ' lights farther ahead and above.
                If bDrawLight AndAlso (bBig OrElse obj.IsOnScreen OrElse obj.Position.DistanceTo(GameplayCamera.Position) < 100) Then
                    Dim lgt As Vector3 = obj.Position + moveDir * 10.0F
                    If bBig Then
                        GTA.World.DrawLightWithRange(lgt + (moveDir * 25.0F), lightColor, 45, 5)
                        GTA.World.DrawLightWithRange(lgt + (moveDir * 25.0F), lightColor, 20, 10)
                        GTA.World.DrawLightWithRange(lgt + (Vector3.WorldUp * 25.0F) + (moveDir * 10.0F), lightColor, 75, 10)
                        GTA.World.DrawLightWithRange(lgt + (moveDir * 25.0F), lightColor, 75, 10)
                    Else
                        GTA.World.DrawLightWithRange(lgt, lightColor, 45, 5)
                        GTA.World.DrawLightWithRange(lgt, lightColor, 20, 10)
                    End If

                End If

                Dim spd As Double = obj.Velocity.Length()

                Dim bHittedSomething As Boolean = [Function].Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, obj)

                If bHittedSomething Then
                    ' The dynamic flag is cycled off and on right after any contact is reported.
                    [Function].Call(Hash.SET_ENTITY_DYNAMIC, obj, False)
                    [Function].Call(Hash.SET_ENTITY_DYNAMIC, obj, True)
                    ' A contact counts only once the rock has slowed to 80% of maxSpeed or less,
                    ' e.g. 64 for a cap of 80; faster rocks keep flying through light hits.
                    If spd > maxSpeed * 0.8 Then
                        bHittedSomething = False
                    End If
                End If
                Dim waterDelay As Integer = 50
                If bBig Then
                    waterDelay = 200
                End If
                If Not obj.IsInWater Then lastOutOfWaterTime = DateAndTime.Now
                ' Nothing detonates in the first 200 ms; after that a counted hit, or being in
                ' water longer than 50 ms (200 ms for a big meteor), detonates it.
                If DateAndTime.Now.Subtract(creationDate).TotalMilliseconds > 200 AndAlso (bHittedSomething OrElse DateAndTime.Now.Subtract(lastOutOfWaterTime).TotalMilliseconds > waterDelay) Then
                    detonate()

                Else
                    ' Velocity is reset along moveDir only when below maxSpeed, plus an extra
                    ' force in the same direction.
                    If obj.Velocity.Length() < maxSpeed Then
                        obj.Velocity = moveDir * CSng(maxSpeed)
                        obj.ApplyForce(moveDir * CSng(maxSpeed))
                    End If
                    [Function].Call(Hash.SET_ENTITY_MAX_SPEED, obj, maxSpeed)

                    ' Pieces (forcedDirZ -1) face along moveDir; every other rock is drawn
                    ' pointing straight down along its horizontal heading.
                    If forcedDirZ = -1 Then
                        obj.Rotation = directionToRotation(moveDir, rotationAngle)
                    Else
                        Dim fallDir As Vector3 = moveDir
                        fallDir.Z = -1.0F
                        obj.Rotation = directionToRotation(fallDir, rotationAngle)
                    End If

                    rotationAngle += rotationStep
                    ' The angle goes back to 0 once past 360.
                    If rotationAngle > 360 Then rotationAngle = 0

                    ' Halves the gap each tick: starting at 0 with a steady speed of 80 it reads
                    ' 40, 60, 70.
                    averageSpeed += (obj.Velocity.Length() - averageSpeed) * 0.5

                    ' Checked when mTickCounter is a multiple of 100, which happens every
                    ' twentieth tick within the counter cycle.
                    If mTickCounter Mod 100 = 0 Then
                        If DateAndTime.Now.Subtract(creationDate).TotalMilliseconds > 200 AndAlso
                            (obj.Position.DistanceTo(spawnPos) < 1 OrElse averageSpeed < maxSpeed * 0.15) Then
                            detonate()
                            Return
                        End If
                    End If
                    If bFXPending AndAlso obj.IsOnScreen Then
                        startFX()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does nothing once bExploded is set. Otherwise it explodes, marks the ground, adds
        ''' effects and pushes or damages nearby entities. It may spawn pieces and delete the rock,
        ''' then marks the rock exploded. Any error skips the remaining steps.
        ''' </summary>
        Public Sub detonate()
            Try
                If bExploded Then Return

                If blipExists(rockBlip) Then rockBlip.Remove()

                Dim bBig As Boolean = mBigMeteorHashes.Contains(obj.Model.Hash)
                Dim bIsInWater As Boolean = obj.IsInWater

                ' Big meteors get a 10/2 explosion instead of 0.25/0.1; the fifth argument is the
                ' negation of the water state.
                If Not bBig Then
                    addExplosion(obj.Position, TExplosionType.Train, 0.25, 0.1, Not bIsInWater, True, Nothing)
                Else
                    addExplosion(obj.Position, TExplosionType.Train, 10, 2, Not bIsInWater, True, Nothing)
                End If

                ' Looks 25 m straight down at the map only, ignoring the rock; the decal is placed
                ' only when ground is found in that range.
                Dim results As RaycastResult = GTA.World.Raycast(obj.Position, obj.Position + Vector3.WorldDown * 25.0F, IntersectOptions.Map, obj)

                If results.DitHitAnything Then
                    ' Next(0, 6) adds 0–5, so decals are 15–20 units for rocks and 35–40 for big
                    ' meteors.
                    Dim RandomNum As Integer = mRandom.Next(0, 6)
                    If bBig Then
                        addDecal(results.HitCoords, TDecalTypes.bang_concrete_bang, 35 + RandomNum, 35 + RandomNum, 20, 0.5, 0.1, 0.1, 0.1)
                    Else
                        addDecal(results.HitCoords, TDecalTypes.bang_concrete_bang, 15 + RandomNum, 15 + RandomNum, 20, 0.5, 0.1, 0.1, 0.1)
                    End If
                End If

                ' The explosion effect plays out of water for every big meteor, and for rocks only
                ' with the extra-FX setting and when on screen or within 15 m of the camera.
                If Not bIsInWater AndAlso (bBig OrElse (bUseExtraExplosionFX AndAlso (obj.IsOnScreen OrElse obj.Position.DistanceTo(GameplayCamera.Position) < 15))) Then

                    ptfx_triggerOnEntity(obj, "scr_agency3b_heli_expl", "scr_agencyheistb", Vector3.Zero, Vector3.Zero, rockPtfxScale * 0.5)

                End If

                If bIsInWater Then

                    ' A submerged rock is frozen, hidden and made non-colliding, and a water burst
                    ' (scale 7 or 2) plays instead.
                    obj.FreezePosition = True
                    obj.Rotation = directionToRotation(moveDir, 0)
                    obj.IsVisible = False
                    setCollision(obj, False, True)
                    If bBig Then
                        ptfx_triggerOnEntity(obj, "scr_ojdg4_water_exp", "scr_oddjobtraffickingair", Vector3.Zero, Vector3.Zero, 7)
                    Else
                        ptfx_triggerOnEntity(obj, "scr_ojdg4_water_exp", "scr_oddjobtraffickingair", Vector3.Zero, Vector3.Zero, 2)
                    End If
                End If
                Dim radius As Integer = 15
                If bBig Then
                    radius = 75
                End If
                radius = 25

                For Each ent As Entity In GTA.World.GetNearbyEntities(obj.Position, CSng(radius))
                    Try
                        ' Entities in a different interior than the rock are left alone.
                        If Exists(ent) AndAlso ent.Handle <> obj.Handle AndAlso obj.Position.DistanceTo(ent.Position) < radius AndAlso
                            [Function].Call(Of Integer)(Hash.GET_INTERIOR_FROM_ENTITY, ent) = [Function].Call(Of Integer)(Hash.GET_INTERIOR_FROM_ENTITY, obj) Then

                            ' Any vehicle within 15 m is passed to derailTrain, which returns at
                            ' once for non-train models.
                            If isVehicle(ent) AndAlso ent.Position.DistanceTo(obj.Position) < 15.0F Then
                                derailTrain(CType(ent, Vehicle))
                            End If

                            ' Ragdolled peds are skipped entirely, so they get neither a new
                            ' ragdoll nor a push.
                            If isPed(ent) AndAlso CType(ent, Ped).IsRagdoll Then Continue For

                            ' The push points from the rock toward the entity raised by the rock
                            ' model's height.
                            Dim destructivedirvec As Vector3 = Vector3.Normalize(ent.Position + Vector3.WorldUp * obj.Model.GetDimensions().Z - obj.Position)
                            Dim destructiveDistance As Double = ent.Position.DistanceTo(obj.Position)
                            ' Power falls linearly with distance, clamped to 0.01–0.95. With
                            ' radius 25 and an entity 10 m away it is 0.6; non-player entities get
                            ' ×1.5 (0.9), the player ×0.7 on foot (0.42) or ×0.45 in a vehicle.
                            Dim explosivePower As Double = 1.0 - System.Math.Min(0.99, System.Math.Max(0.05, destructiveDistance / radius))

                            If bBig Then
                                ' A big meteor's push has an upward component of at least 0.5 and
                                ' 1.5× the power.
                                destructivedirvec.Z = CSng(System.Math.Max(0.5, CDbl(destructivedirvec.Z)))
                                explosivePower *= 1.5
                            End If
                            If Not ent.Handle = GTA.Game.Player.Character.Handle Then
                                explosivePower *= 1.5
                            Else
                                If Exists(GTA.Game.Player.Character.CurrentVehicle) Then
                                    explosivePower *= 0.45
                                Else
                                    explosivePower *= 0.7
                                End If

                            End If
                            If isPed(ent) Then
                                ' Peds react above 0.35 power, or above 0.1 for big meteors.
                                If explosivePower > 0.35 OrElse (bBig AndAlso explosivePower > 0.1) Then
                                    ' An attached ped with no vehicle is detached only while in
                                    ' the air; one in a vehicle, above 0.7 power, may lose doors
                                    ' 0–7, each with a 25% chance.
                                    If ent.IsAttached() Then
                                        Dim entVeh As Vehicle = getPedVehicle(ent)
                                        If Not Exists(entVeh) Then
                                            If isEntInAir(ent) Then
                                                ent.Detach()
                                            End If

                                        Else
                                            If explosivePower > 0.7 Then
                                                Dim doorsnum As Short = 0
                                                Do
                                                    If mRandom.NextDouble() < 0.25 Then entVeh.BreakDoor(CType(doorsnum, VehicleDoor))
                                                    doorsnum += 1S
                                                Loop While doorsnum <= 7
                                            End If
                                        End If
                                    End If
                                    ' Ragdoll time is 1000 × power ms, e.g. 600 ms at 0.6; peds
                                    ' still attached get none.
                                    If Not ent.IsAttached() Then setPedToRagdoll(CType(ent, Ped), CShort(1000 * explosivePower), CShort(1000 * explosivePower), 0, True, True, False)
                                End If
                            ElseIf isVehicle(ent) Then
                                [Function].Call(Hash.SET_VEHICLE_HAS_STRONG_AXLES, ent, True)

                                ' Vehicles above 0.8 power take damage at the blast's offset and
                                ' may lose doors; above 0.9 they explode unless the player is in
                                ' them.
                                If explosivePower > 0.8 Then
                                    Dim offset As Vector3 = ent.GetOffsetFromWorldCoords(obj.Position)
                                    [Function].Call(Hash.SET_VEHICLE_DAMAGE, ent, offset.X, offset.Y, offset.Z, 500 * explosivePower, 500 * explosivePower, 1)
                                End If
                                If explosivePower > 0.8 Then
                                    Dim doorsnum As Short = 0
                                    Do
                                        If mRandom.NextDouble() < 0.25 Then CType(ent, Vehicle).BreakDoor(CType(doorsnum, VehicleDoor))
                                        doorsnum += 1S
                                    Loop While doorsnum <= 7
                                End If

                                If explosivePower > 0.9 AndAlso Not (Exists(GTA.Game.Player.Character.CurrentVehicle) AndAlso GTA.Game.Player.Character.CurrentVehicle.Handle = ent.Handle) Then
                                    CType(ent, Vehicle).Explode()
                                End If
                            End If

                            ' A push is applied above 0.45 power (0.2 for big meteors), at the
                            ' blast's position relative to the entity.
                            If explosivePower > 0.45 OrElse (bBig AndAlso explosivePower > 0.2) Then
                                ent.ApplyForce(destructivedirvec * CSng(explosivePower), ent.GetOffsetFromWorldCoords(obj.Position))
                            End If
                        End If
                    Catch

                    End Try
                Next

                ' Every big meteor breaks into boulders; a boulder rock breaks into pieces only
                ' with the pieces setting, on screen and within 100 m of the camera.
                If bBig OrElse (bCreatePiecesAfterExp AndAlso mBoulderHashes.Contains(obj.Model.Hash) AndAlso obj.IsOnScreen AndAlso obj.Position.DistanceTo(GameplayCamera.Position) < 100) Then
                    Dim bCreatedPieces As Boolean = False
                    Dim chkLowBound As Integer = 2
                    Dim chkHighBound As Integer = 6
                    If bBig Then
                        chkLowBound = 4
                        chkHighBound = 8
                    End If
                    Dim numP As Integer = mRandom.Next(chkLowBound, chkHighBound)
                    Dim rotT As Double = 0

                    Dim headingStep As Double = 360 / numP
                    Dim dirVec As Vector3 = RotationToDirection(obj.Rotation)
                    ' The loop is inclusive, so boulders give 3–6 pieces and big meteors 5–8;
                    ' headingStep divides 360 by numP, e.g. 90 degrees for numP 4.
                    For iRotCount As Short = 0 To CShort(numP)
                        Try
                            Dim retProp As Prop
                            If bIsOnline Then
                                If bBig Then
                                    retProp = createProp(mBoulderHashes(mRandom.Next(0, mBoulderHashes.Count)), getCreationPos(15, 15), False, True, bIsOnline)
                                Else
                                    Dim pieceModel As Model = mPieceModels(mRandom.Next(0, mPieceModels.Count))
                                    retProp = createProp(pieceModel.Hash, getCreationPos(15, 15), False, True, bIsOnline)
                                End If
                            Else
                                If bBig Then
                                    retProp = GTA.World.CreateProp(mBoulderHashes(mRandom.Next(0, mBoulderHashes.Count)), getCreationPos(15, 15), False, False)
                                Else
                                    Dim pieceModel As Model = mPieceModels(mRandom.Next(0, mPieceModels.Count))
                                    retProp = GTA.World.CreateProp(pieceModel.Hash, getCreationPos(15, 15), False, False)
                                End If
                            End If

                            If Exists(retProp) Then

                                If bBig Then
                                    ' Each piece is attached to the rock for one frame and then
                                    ' detached, leaving it at the attach point; big meteor pieces
                                    ' are stacked 0.5 m apart upward.
                                    retProp.AttachTo(obj, 0, Vector3.WorldUp * CSng(iRotCount) * 0.5F, Vector3.Zero)
                                Else
                                    retProp.AttachTo(obj, 0, Vector3.WorldUp * 0.25F, Vector3.Zero)
                                End If
                                Wait(0)
                                retProp.Detach()

                                [Function].Call(Hash.SET_ENTITY_MAX_SPEED, retProp, 40.0)

                                ' The piece's direction adds the rock's facing to the current fan
                                ' heading, with upward lift 0.5–1.
                                Dim rockDirVec As Vector3 = dirVec + HeadingToDirection(rotT)
                                rockDirVec.Z = CSng(0.5 + mRandom.NextDouble() * 0.5)

                                rotT += headingStep
                                If Not bBig Then
                                    retProp.ApplyForce((rockDirVec) * 20.0F + (Vector3.WorldUp * 5.0F), Vector3.WorldNorth + Vector3.WorldEast)
                                Else
                                    ' Big-meteor pieces become TMeteor objects flying out and
                                    ' curving down. Form_Tick's backwards index loop has fixed
                                    ' bounds, so a piece appended here is first ticked on the next
                                    ' frame.
                                    Dim proppel As New TMeteor(retProp, Vector3.Zero)
                                    proppel.moveDir = rockDirVec + Vector3.WorldUp
                                    proppel.forcedDirZ = -1
                                    proppel.maxSpeed = 80
                                    mRocks.Add(proppel)
                                End If
                                retProp.ResetAlpha()
                                retProp.IsVisible = True

                                ' Each piece is released after 15 seconds; the piece TMeteor may
                                ' detonate before that.
                                Dim nlt_ent As New TNoLongerNeeded(retProp, 15000)
                                bCreatedPieces = True
                            End If

                        Catch
                        End Try
                    Next
                    ' The rock itself is deleted offline or released online only when pieces were
                    ' attempted.
                    If Not bIsOnline Then
                        obj.Delete()
                    Else
                        obj.MarkAsNoLongerNeeded()
                    End If
                End If
                bExploded = True
                ' creationDate is reused as the blast time for the 50 ms delay in tick.
                creationDate = DateAndTime.Now
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Keeps an entity for a lifetime, then releases it to the game. Instances live only in
    ''' mNoLongerNeeded, so the caller need not keep a reference.
    ''' </summary>
    Public Class TNoLongerNeeded

        Public obj As Entity = Nothing
        Public timerAlive As DateTime
        Public maxTime As Integer = 10000

        ''' <summary>
        ''' Registers only if the entity exists; the 10000 ms field default applies just to
        ''' unregistered instances.
        ''' </summary>
        Public Sub New(p As Entity, Optional lifeTime As Integer = 15000)
            obj = p
            If Exists(obj) Then
                timerAlive = DateAndTime.Now
                maxTime = lifeTime
                mNoLongerNeeded.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' Once the lifetime passes, it releases the entity if still present and removes itself,
        ''' which is why Form_Tick loops over the list backwards.
        ''' </summary>
        Public Sub tick()
            If DateAndTime.Now.Subtract(timerAlive).TotalMilliseconds > maxTime Then
                Try
                    If Exists(obj) Then obj.MarkAsNoLongerNeeded()
                Catch
                End Try
                mNoLongerNeeded.Remove(Me)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Keeps a rebuilt train moving near its old speed, fading the push out, and gets rid of it
    ''' after 30 seconds. Runs only on the ticks where tickTrainMovers is called.
    ''' </summary>
    Private Class TTrainMover

        Public train As Vehicle = Nothing
        Public vel As Vector3

        Private timerAlive As DateTime

        Public Sub New(v As Vehicle)
            train = v
            If Exists(train) Then
                ' The target is 1.25× the speed at creation, e.g. 20 becomes 25.
                vel = train.Velocity * 1.25F

                timerAlive = DateAndTime.Now
                mTrainMovers.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' Every way out throws, and the catch removes this mover from mTrainMovers, so a failed or
        ''' finished mover stops being ticked.
        ''' </summary>
        Public Sub tick()
            Try
                If DateAndTime.Now.Subtract(timerAlive).TotalSeconds > 30 Then
                    If Not Exists(train) Then
                        Throw New Exception("gone")
                    End If

                    ' Past 30 seconds the train is deleted offline only when more than 75 m from
                    ' the camera, and released otherwise.
                    If train.Position.DistanceTo(GameplayCamera.Position) > 75 Then
                        If Not bIsOnline Then
                            train.Delete()
                        Else
                            train.MarkAsNoLongerNeeded()
                        End If
                    Else
                        train.MarkAsNoLongerNeeded()
                    End If
                    Throw New Exception("released")
                End If

                ' Once the target falls to 0.2 or less the mover stops acting until its 30 seconds
                ' are up.
                If vel.Length() > 0.2 Then
                    Dim velA As Vector3 = train.Velocity
                    ' Slower than target: push along the target direction with at most 1 unit plus
                    ' a 0.5 downward push; otherwise lose 1% speed.
                    If velA.Length() < vel.Length() Then
                        train.ApplyForce(Vector3.Normalize(vel) * System.Math.Min(1.0F, vel.Length()) + Vector3.WorldDown * 0.5F)
                    Else
                        train.Speed = CSng(train.Speed * 0.99)
                    End If

                    ' After 3 seconds the target drops 1% per call, e.g. 25 → 24.75.
                    If DateAndTime.Now.Subtract(timerAlive).TotalMilliseconds > 3000 Then
                        vel *= 0.99F
                    End If

                End If
            Catch ex As Exception
                mTrainMovers.Remove(Me)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Kills a ped 200 ms after the killer is created; the instance lives in mPedKillers.
    ''' </summary>
    Private Class TPedKiller
        Public p As Ped
        Public timerDie As DateTime

        ''' <summary>
        ''' Adds itself to mPedKillers without checking that the ped exists.
        ''' </summary>
        Public Sub New(pPed As Ped)
            p = pPed
            timerDie = DateAndTime.Now
            mPedKillers.Add(Me)
        End Sub

        ''' <summary>
        ''' Removes itself from the list first, so a failing Kill does not keep it listed.
        ''' </summary>
        Public Sub tick()
            If DateAndTime.Now.Subtract(timerDie).TotalMilliseconds > 200 Then
                mPedKillers.Remove(Me)
                Try
                    p.Kill()
                Catch
                End Try
            End If
        End Sub
    End Class

End Class
