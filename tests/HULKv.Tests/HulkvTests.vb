Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

Public Class HulkvTests
    ' A started script: 200 ms after load its first tick runs the init.
    Private Function Start(Optional ini As String = Nothing) As HULKv
        NewGame()
        If ini IsNot Nothing Then File.WriteAllText("scripts/HULKv.ini", ini)
        Dim h As New HULKv()
        Thread.Sleep(220)
        h.RaiseTick()
        ' The menu ignores keys for 500 ms after it is built.
        Thread.Sleep(520)
        Return h
    End Function

    Private Sub Choose(h As HULKv, name As String)
        h.mMenu.showMenu()
        h.mMenu.index = CShort(h.mMenu.itens.IndexOf(h.mMenu.findItem(name)))
        Press(h, Keys.Return)
    End Sub

    Private Function HulkHash() As Integer
        Return New Model("u_m_y_babyd").Hash
    End Function

    <Fact>
    Public Sub StartWritesDefaultsMarkerAndMenu()
        Dim h As HULKv = Start()
        Dim ini As String = IniText("HULKv.ini")
        For Each line As String In {"hkToggle=None", "hkThunderClap=T", "hkLift=E", "hulkModel=u_m_y_babyd"}
            Assert.Contains(line, ini)
        Next
        Assert.Contains("hkShowMenuKeyTwo=LControlKey", IniText("FenvoVia.ini"))
        Assert.True(File.Exists("scripts/HULKv.qualanix"))
        Assert.Equal({"toggle", "spawn", "model", "close"}, h.mMenu.itens.Select(Function(i) i.name))
        Assert.Equal("HULK model: u_m_y_babyd", h.mMenu.findItem("model").getCaption())
    End Sub

    <Fact>
    Public Sub SharedIniRequestOpensMenuAndOnlyTheFullHotkeyClosesIt()
        Dim h As HULKv = Start()
        File.AppendAllText("scripts/FenvoVia.ini", "[menu]" & vbLf & "display=HULKv" & vbLf)
        Run(h, 1100)
        Assert.True(h.mMenu.bMenuOn)
        Press(h, Keys.N)
        Assert.True(h.mMenu.bMenuOn)
        Game.PressKey(Keys.LControlKey)
        Press(h, Keys.N)
        Game.ReleaseKey(Keys.LControlKey)
        Assert.False(h.mMenu.bMenuOn)
    End Sub

    <Fact>
    Public Sub PowersFromMenuMakeThePlayerTheHulkAndBackWithClothesAndWeapons()
        Dim h As HULKv = Start()
        Dim player As Ped = Game.Player.Character
        Dim ownModel As Integer = player.Model.Hash
        [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, player, 3, 5, 1, 0)
        [Function].Call(Hash.GIVE_WEAPON_TO_PED, player, New Model("WEAPON_PISTOL").Hash, 30, False, True)
        Choose(h, "toggle")
        Assert.Equal(HulkHash(), Game.Player.Character.Model.Hash)
        Assert.Equal(5000, Game.Player.Character.Health)
        Assert.Contains("[host] subtitle: HULK powers ON", UI.Messages)
        Run(h, 300)
        Choose(h, "toggle")
        Assert.Contains("[host] subtitle: HULK powers OFF", UI.Messages)
        player = Game.Player.Character
        Assert.Equal(ownModel, player.Model.Hash)
        Assert.Equal(5, [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, player, 3))
        Assert.True([Function].Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, player, New Model("WEAPON_PISTOL").Hash, False))
    End Sub

    <Fact>
    Public Sub ToggleHotkeyFromIniTurnsPowersOnAndOff()
        Dim h As HULKv = Start("[hotkeys]" & vbLf & "hkToggle=F5" & vbLf)
        Press(h, Keys.F5)
        Assert.Equal(HulkHash(), Game.Player.Character.Model.Hash)
        Press(h, Keys.F5)
        Assert.NotEqual(HulkHash(), Game.Player.Character.Model.Hash)
    End Sub

    <Fact>
    Public Sub EnemyHulkSpawnsNearThePlayerAndTicks()
        Dim h As HULKv = Start()
        Choose(h, "spawn")
        Dim enemy As Ped = World.GetAllPeds().Single(Function(p) p.Model.Hash = HulkHash())
        Assert.True(enemy.Position.DistanceTo(Game.Player.Character.Position) < 30)
        Run(h, 1500)
        Assert.True(Entity.Exists(enemy))
    End Sub
End Class
