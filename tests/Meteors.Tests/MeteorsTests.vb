Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

Public Class MeteorsTests
    Private Function Start(Optional ini As String = Nothing) As Meteors
        Return TestGame.Start(Of Meteors)(ini)
    End Function

    Private Sub Choose(m As Meteors, name As String)
        TestGame.Choose(m, m.mMenu, name)
    End Sub

    Private Function NewestProp() As Integer
        Return World.GetAllProps().Select(Function(p) p.Handle).DefaultIfEmpty(0).Max()
    End Function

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
        File.AppendAllText("scripts/FenvoVia.ini", "[menu]" & vbLf & "display=Meteors" & vbLf)
        Run(m, 1100)
        Assert.True(m.mMenu.bMenuOn)
        Assert.DoesNotContain("display=Meteors", IniText("FenvoVia.ini"))
        Press(m, Keys.Up)
        Assert.Equal("close", m.mMenu.selectedItem().name)
        Press(m, Keys.NumPad2)
        Assert.Equal("toggle", m.mMenu.selectedItem().name)
        Press(m, Keys.N)
        Assert.True(m.mMenu.bMenuOn)
        Game.PressKey(Keys.LControlKey)
        Press(m, Keys.N)
        Game.ReleaseKey(Keys.LControlKey)
        Assert.False(m.mMenu.bMenuOn)
        m.mMenu.showMenu()
        Press(m, Keys.NumPad0)
        Assert.False(m.mMenu.bMenuOn)
    End Sub

    <Fact>
    Public Sub RainFromMenuDetonatesRocksReplacesAHitTrainAndStopsWhenToggledOff()
        ' Rocks fall from low, close in front of the player.
        Dim m As Meteors = Start("[general]" & vbLf & "heightOfGround=50" & vbLf & "radiusMinDist=0" & vbLf & "radiusMaxDist=3" & vbLf & "bCreateDistantRocks=0" & vbLf)
        Dim train As Vehicle = World.CreateVehicle(New Model("freight"), New Vector3(0, 15, 0))
        Choose(m, "toggle")
        Assert.False(m.mMenu.bMenuOn)
        Run(m, 7000)
        Assert.NotEmpty(World.Explosions)
        Assert.False(Entity.Exists(train))
        Assert.Contains(World.GetAllVehicles(), Function(v) v.Model.Hash = train.Model.Hash)
        Choose(m, "toggle")
        Run(m, 4000)
        Dim newest As Integer = NewestProp()
        Run(m, 1200)
        Assert.Equal(newest, NewestProp())
        Choose(m, "preset1")
    End Sub

    <Fact>
    Public Sub PedsAroundReactWhenTheRainStarts()
        Dim m As Meteors = Start()
        Dim ped As Ped = World.CreatePed(New Model("a_f_y_hipster_01"), New Vector3(4, 4, 0))
        ' Only peds weaker than the player react.
        Dim strong As Ped = World.CreatePed(New Model("a_m_y_hipster_01"), New Vector3(-4, 4, 0))
        [Function].Call(Hash.SET_PED_MAX_HEALTH, ped, 150)
        Choose(m, "toggle")
        Assert.True(ped.Task.Calls.Any(Function(c) c.StartsWith("Cower") OrElse c.StartsWith("FleeFrom")))
        Assert.Empty(strong.Task.Calls)
    End Sub

    <Fact>
    Public Sub ToggleHotkeyFromIniStartsTheRainAndPlayerDeathStopsIt()
        Dim m As Meteors = Start("[hotkeys]" & vbLf & "hkToggle=F5" & vbLf)
        Dim before As Integer = NewestProp()
        Press(m, Keys.F5)
        Run(m, 700)
        Assert.True(NewestProp() > before)
        Game.Player.Character.Kill()
        Run(m, 4000)
        Dim newest As Integer = NewestProp()
        Run(m, 1200)
        Assert.Equal(newest, NewestProp())
    End Sub

    <Fact>
    Public Sub PresetSetsTheSixNumbersInIniAndMenu()
        Dim m As Meteors = Start()
        Choose(m, "preset3")
        Dim ini As String = IniText("Meteors.ini")
        For Each line As String In {"minRocksPerCreation=5", "maxRocksPerCreation=20", "timeCreateNewRocks=5000", "radiusMinDist=25", "radiusMaxDist=200", "heightOfGround=300"}
            Assert.Contains(line, ini)
        Next
        Assert.Equal("200", m.mMenu.findItem("radiusMaxDist").value)
        Assert.Contains("[host] subtitle: Preset 3 loaded...", UI.Messages)
        Choose(m, "preset1")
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
        Thread.Sleep(550)
        Game.KeyboardText = "9"
        Choose(m, "minRocksPerCreation")
        Assert.Equal("7", m.mMenu.findItem("minRocksPerCreation").value)
        Thread.Sleep(550)
        Game.KeyboardText = "abc"
        Choose(m, "heightOfGround")
        Assert.Equal("210", m.mMenu.findItem("heightOfGround").value)
        Thread.Sleep(550)
        Game.KeyboardText = "10"
        Choose(m, "heightOfGround")
        Assert.Equal("50", m.mMenu.findItem("heightOfGround").value)
        Thread.Sleep(550)
        Choose(m, "preset1")
    End Sub
End Class
