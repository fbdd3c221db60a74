Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

Public Class MeteorsTests
    ' Meteors keeps its settings in Shared fields, as the one script of a game session does; each
    ' test starts from the values they had before any test ran.
    Private Shared ReadOnly Defaults As Dictionary(Of FieldInfo, Object) = GetType(Meteors).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(f) f.FieldType.IsValueType).ToDictionary(Function(f) f, Function(f) f.GetValue(Nothing))

    ''' <summary>
    ''' xUnit makes a new instance for every test, so this restore runs before each one.
    ''' </summary>
    Public Sub New()
        For Each d As KeyValuePair(Of FieldInfo, Object) In Defaults
            d.Key.SetValue(Nothing, d.Value)
        Next
    End Sub

    Private Function Start(Optional ini As String = Nothing) As Meteors
        Return TestGame.Start(Of Meteors)(ini)
    End Function

    Private Sub Choose(m As Meteors, name As String)
        TestGame.Choose(m, m.mMenu, name)
    End Sub

    ' Rocks fall from low, close in front of the player, and none from afar.
    Private Const QuickRain As String = "[general]" & vbLf & "heightOfGround=50" & vbLf & "radiusMinDist=0" & vbLf & "radiusMaxDist=3" & vbLf & "bCreateDistantRocks=0" & vbLf

    ' Rock batches made so far: each creation pass first releases the effect assets.
    Private Function Batches() As Integer
        ' ToArray takes a snapshot of the recorded calls before counting those with this hash.
        Return [Function].Calls.ToArray().Count(Function(c) c.Hash = CType(&H88C6814073DD4A73UL, Hash))
    End Function

    ' The rain has stopped: no creation pass comes after the next tick.
    Private Sub AssertNoMoreBatches(m As Meteors)
        ' The first 100 ms lets a pass already due finish. The 1200 ms after it span more than two
        ' 500 ms creation intervals (the default timeCreateNewRocks), so a rain still running
        ' would add a batch.
        Run(m, 100)
        Dim made As Integer = Batches()
        Run(m, 1200)
        Assert.Equal(made, Batches())
    End Sub

    <Fact>
    Public Sub StartWritesDefaultsMarkerAndMenu()
        Dim m As Meteors = Start()
        Dim ini As String = IniText("Meteors.ini")
        For Each line As String In {"minRocksPerCreation=0", "maxRocksPerCreation=4", "timeCreateNewRocks=500", "heightOfGround=210", "bKeepRocks=1", "bDrawLight=1", "hkToggle=None", "light_color_R=255"}
            Assert.Contains(line, ini)
        Next
        Assert.Contains("hkShowMenu=N", IniText("FenvoVia.ini"))
        Assert.Equal("Meteors NIB Style v1.2", File.ReadAllText("scripts/Meteors.qualanix"))
        Assert.Equal(20, m.mMenu.itens.Count)
        Assert.Equal("Min. meteors per creation: 0", m.mMenu.findItem("minRocksPerCreation").getCaption())
    End Sub

    <Fact>
    Public Sub SharedIniRequestOpensMenuWhichKeysNavigateAndClose()
        Dim m As Meteors = Start()
        File.AppendAllText("scripts/FenvoVia.ini", "[display]" & vbLf & "menu=Meteors" & vbLf)
        Run(m, 1100)
        Assert.True(m.mMenu.bMenuOn)
        ' The request line is taken out of the shared INI once the menu opens.
        Assert.DoesNotContain("menu=Meteors", IniText("FenvoVia.ini"))
        ' Up from the first item wraps to close, and NumPad2 moves down back round to toggle, so
        ' the list loops.
        Press(m, Keys.Up)
        Assert.Equal("close", m.mMenu.selectedItem().name)
        Press(m, Keys.NumPad2)
        Assert.Equal("toggle", m.mMenu.selectedItem().name)
        Press(m, Keys.N)
        Assert.True(m.mMenu.bMenuOn)
        Game.PressKey(Keys.LControlKey)
        Press(m, Keys.N)
        Assert.False(m.mMenu.bMenuOn)
        ' The hotkey opens a closed menu.
        Press(m, Keys.N)
        Game.ReleaseKey(Keys.LControlKey)
        Assert.True(m.mMenu.bMenuOn)
        Press(m, Keys.NumPad0)
        Assert.False(m.mMenu.bMenuOn)
    End Sub

    <Fact>
    Public Sub RainFromMenuDetonatesRocksReplacesAHitTrainAndStopsWhenToggledOff()
        Dim m As Meteors = Start(QuickRain)
        ' Trains all around where the rocks fall.
        Dim trains As New List(Of Vehicle)
        ' x and y each take three values, -30, 0, 30 and -15, 15, 45, so nine freight trains stand
        ' around the rain.
        For x As Integer = -30 To 30 Step 30
            For y As Integer = -15 To 45 Step 30
                trains.Add(World.CreateVehicle(New Model("freight"), New Vector3(x, y, 0)))
            Next
        Next
        Choose(m, "toggle")
        Assert.False(m.mMenu.bMenuOn)
        Run(m, 7000)
        Assert.NotEmpty(World.Explosions)
        ' Each rock detonates once: its blast effect is started on it once.
        Dim blasted As Object() = [Function].Calls.ToArray().Where(Function(c) c.Hash = Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY AndAlso CStr(c.Args(0)) = "scr_agency3b_heli_expl").Select(Function(c) c.Args(1)).ToArray()
        Assert.NotEmpty(blasted)
        Assert.Equal(blasted.Length, blasted.Distinct().Count())
        ' A hit train and every train near it are replaced by new ones.
        Assert.DoesNotContain(trains, Function(t) Entity.Exists(t))
        ' Nine freight trains must exist again, one replacement for each removed train.
        Assert.Equal(trains.Count, World.GetAllVehicles().Count(Function(v) v.Model = trains(0).Model))
        Choose(m, "toggle")
        AssertNoMoreBatches(m)
    End Sub

    <Fact>
    Public Sub APlaneWithAPilotLikeAPedNearByPassesEvery15s()
        Dim m As Meteors = Start(QuickRain)
        Dim ped As Ped = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(4, 4, 0))
        Choose(m, "toggle")
        Run(m, 15500)
        ' Single requires exactly one plane within 200 of the player. Assert.Equal with precision
        ' 0 compares its height rounded to a whole number.
        Dim plane As Vehicle = World.GetAllVehicles().Single(Function(v) v.Model.IsPlane AndAlso v.Position.DistanceTo(Game.Player.Character.Position) < 200)
        Assert.Equal(35.0F, plane.Position.Z, 0)
        ' The pilot wears the model of the ped standing nearby.
        Assert.Equal(ped.Model, plane.GetPedOnSeat(VehicleSeat.Driver).Model)
    End Sub

    <Fact>
    Public Sub PedsAroundReactWhenTheRainStarts()
        Dim m As Meteors = Start()
        Dim ped As Ped = World.CreatePed(New Model("a_f_y_hipster_01"), New Vector3(4, 4, 0))
        ' Only peds weaker than the player react.
        Dim strong As Ped = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(-4, 4, 0))
        ' Max health 150 makes this ped the weaker one, while the other keeps its default.
        [Function].Call(Hash.SET_PED_MAX_HEALTH, ped, 150)
        Choose(m, "toggle")
        ' No ticks run between the choice and the check, so the reaction must come as the rain is
        ' toggled on.
        Assert.True(ped.Task.Calls.Any(Function(c) c.StartsWith("Cower") OrElse c.StartsWith("FleeFrom")))
        Assert.Empty(strong.Task.Calls)
    End Sub

    <Fact>
    Public Sub ToggleHotkeyFromIniStartsTheRainAndPlayerDeathStopsIt()
        ' F5 is bound in the same INI as QuickRain, so the hotkey starts the quick rain.
        Dim m As Meteors = Start(QuickRain & "[hotkeys]" & vbLf & "hkToggle=F5" & vbLf)
        Press(m, Keys.F5)
        Run(m, 700)
        Assert.True(Batches() > 0)
        ' Killing the player must end the rain without the toggle.
        Game.Player.Character.Kill()
        AssertNoMoreBatches(m)
    End Sub

    <Fact>
    Public Sub PresetSetsTheSixNumbersInIniAndMenu()
        Dim m As Meteors = Start()
        Choose(m, "preset3")
        Dim ini As String = IniText("Meteors.ini")
        ' Preset 3 writes these six values, and the menu shows them too, as the string 200 for
        ' radiusMaxDist.
        For Each line As String In {"minRocksPerCreation=5", "maxRocksPerCreation=20", "timeCreateNewRocks=5000", "radiusMinDist=25", "radiusMaxDist=200", "heightOfGround=300"}
            Assert.Contains(line, ini)
        Next
        Assert.Equal("200", m.mMenu.findItem("radiusMaxDist").value)
        Assert.Contains("[host] subtitle: Preset 3 loaded...", UI.Messages)
    End Sub

    <Fact>
    Public Sub DoomsdaySceneSetsStormAndEvening()
        Dim m As Meteors = Start()
        Choose(m, "loadscene")
        Assert.Equal(Weather.ThunderStorm, World.Weather)
        Assert.Equal(New TimeSpan(20, 0, 0), World.CurrentDayTime)
        Assert.False(m.mMenu.bMenuOn)
    End Sub

    <Fact>
    Public Sub TrueFalseItemFlipsShowsAndWrites()
        Dim m As Meteors = Start()
        Choose(m, "bKeepRocks")
        ' bKeepRocks starts at 1, so the first choice flips it to False, written as 0, and the
        ' second flips it back to 1.
        Assert.Equal("False", m.mMenu.findItem("bKeepRocks").value)
        Assert.Contains("bKeepRocks=0", IniText("Meteors.ini"))
        Choose(m, "bKeepRocks")
        Assert.Contains("bKeepRocks=1", IniText("Meteors.ini"))
    End Sub

    <Fact>
    Public Sub NumberItemsReadTheKeyboardAndClamp()
        Dim m As Meteors = Start()
        Game.KeyboardText = "7"
        Choose(m, "maxRocksPerCreation")
        Assert.Equal("7", m.mMenu.findItem("maxRocksPerCreation").value)
        Assert.Contains("maxRocksPerCreation=7", IniText("Meteors.ini"))
        ' The keys that follow typed input are ignored for a while.
        Assert.True(m.mMenu.userInputInProgress())
        ' Each 550 ms sleep outlasts that pause, so the choice that follows it is taken.
        Thread.Sleep(550)
        Game.KeyboardText = "9"
        Choose(m, "minRocksPerCreation")
        ' The 9 typed for the minimum is above the maximum of 7 just set, and is held at 7.
        Assert.Equal("7", m.mMenu.findItem("minRocksPerCreation").value)
        Thread.Sleep(550)
        Game.KeyboardText = "abc"
        Choose(m, "heightOfGround")
        ' abc is not a number, so heightOfGround keeps its default 210.
        Assert.Equal("210", m.mMenu.findItem("heightOfGround").value)
        Thread.Sleep(550)
        Game.KeyboardText = "10"
        Choose(m, "heightOfGround")
        ' 10 is below the lowest height the item allows, and comes out as 50.
        Assert.Equal("50", m.mMenu.findItem("heightOfGround").value)
    End Sub
End Class
