Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

' HULKv keeps the player's hulk (playerHulk) and every hulk (hulkList) in Shared fields, as the one script
' of a game session does; tests of one run empty them so a hulk of one test does not act in the next.
Public Module HulkvState
    ''' <summary>
    ''' Both fields are looked up by name through reflection because they are not public, so a
    ''' renamed field makes GetField return Nothing and this call fail. hulkList is emptied in
    ''' place, so HULKv keeps the same list object.
    ''' </summary>
    Public Sub Clear()
        Dim f As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        GetType(HULKv).GetField("playerHulk", f).SetValue(Nothing, Nothing)
        CType(GetType(HULKv).GetField("hulkList", f).GetValue(Nothing), IList).Clear()
    End Sub

    ' HULKv's random choices (mRandom), seeded so they are the same every run.
    Public Sub SeedRandom()
        ' The new Random(0) replaces the shared generator, so every draw made after this call
        ' follows one fixed sequence.
        GetType(HULKv).GetField("mRandom", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New Random(0))
    End Sub

    ' A started HULKv with the player's powers on, toggled with F5 as a player would.
    Public Function StartWithPowers(Optional freshGame As Boolean = True) As HULKv
        ' Clearing first keeps a hulk left by an earlier test out of the new script.
        Clear()
        ' The written INI binds the toggle to F5, since the default hkToggle is None. With
        ' freshGame False the current folder and world are kept, so files a test wrote beforehand
        ' are still there.
        Dim h As HULKv = TestGame.Start(Of HULKv)("[hotkeys]" & vbLf & "hkToggle=F5" & vbLf, freshGame)
        Press(h, Keys.F5)
        ' 300 ms of ticks follow the toggle, so the caller gets a script that has already run with
        ' the powers on.
        Run(h, 300)
        Return h
    End Function
End Module

Public Class HulkvTests
    ''' <summary>
    ''' Every test in this class starts this way, on a fresh game folder and with HULKv's shared
    ''' hulks cleared.
    ''' </summary>
    Private Function Start(Optional ini As String = Nothing) As HULKv
        HulkvState.Clear()
        Return TestGame.Start(Of HULKv)(ini)
    End Function

    Private Sub Choose(h As HULKv, name As String)
        TestGame.Choose(h, h.mMenu, name)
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
    Public Sub SharedIniRequestOpensMenuAndOnlyTheFullHotkeyClosesAndOpensIt()
        Dim h As HULKv = Start()
        File.AppendAllText("scripts/FenvoVia.ini", "[display]" & vbLf & "menu=HULKv" & vbLf)
        Run(h, 1100)
        Assert.True(h.mMenu.bMenuOn)
        ' N alone, without hkShowMenuKeyTwo's LControlKey held, leaves the open menu on.
        Press(h, Keys.N)
        Assert.True(h.mMenu.bMenuOn)
        Game.PressKey(Keys.LControlKey)
        ' With LControlKey held, N closes the menu, and the next N, with the key still down, opens
        ' it again.
        Press(h, Keys.N)
        Assert.False(h.mMenu.bMenuOn)
        Press(h, Keys.N)
        Game.ReleaseKey(Keys.LControlKey)
        Assert.True(h.mMenu.bMenuOn)
    End Sub

    <Fact>
    Public Sub MenuWithoutLoopStopsOnItsLastItemAndAnEmptyMenuSelectsNothing()
        NewGame()
        ' With looping off, moving past the last item stays on it. The input timer set a second
        ' back lets the menu take keys at once instead of ignoring them after it is built.
        Dim m As New TMenu("title") With {.bLoopList = False, .userInputTimer = Now.AddSeconds(-1)}
        For Each name As String In {"a", "b", "c"}
            m.addItem(name, name)
        Next
        m.showMenu()
        ' Three Downs from a go to b, then c, then stay on c, and the Up that follows selects b.
        For i As Integer = 1 To 3
            m.keyDown(Keys.Down)
        Next
        m.keyDown(Keys.Up)
        m.menuTick()
        World.Advance()
        ' The highlighted item is drawn after the others.
        Assert.Contains("[host] screen: a | c | b | title", UI.Messages)
        Dim empty As New TMenu("empty") With {.userInputTimer = Now.AddSeconds(-1)}
        empty.showMenu()
        Assert.Equal(TMenu.menuResult.none, empty.keyDown(Keys.Return))
    End Sub

    <Fact>
    Public Sub PowersFromMenuMakeThePlayerTheHulkAndBackWithClothesAndWeapons()
        Dim h As HULKv = Start()
        Dim player As Ped = Game.Player.Character
        Dim ownModel As Integer = player.Model.Hash
        ' Drawable 5 of component 3 and a pistol are set before the powers come on, and both must
        ' be back after the powers go off.
        [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, player, 3, 5, 1, 0)
        [Function].Call(Hash.GIVE_WEAPON_TO_PED, player, New Model("WEAPON_PISTOL").Hash, 30, False, True)
        Choose(h, "toggle")
        Assert.Equal(HulkHash(), Game.Player.Character.Model.Hash)
        Assert.Equal(5000, Game.Player.Character.Health)
        Assert.Contains("[host] subtitle: HULK powers ON", UI.Messages)
        Run(h, 300)
        Choose(h, "toggle")
        Assert.Contains("[host] subtitle: HULK powers OFF", UI.Messages)
        ' The model swap can leave the earlier reference on the replaced character, so the
        ' player's ped is read again.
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
    Public Sub EnemyHulkSpawnsNearThePlayer()
        Dim h As HULKv = Start()
        Choose(h, "spawn")
        ' The powers are off, so the player's ped cannot match the hulk model, and Single finds
        ' only the spawned hulk, which must be within 30 of the player.
        Dim enemy As Ped = World.GetAllPeds().Single(Function(p) p.Model.Hash = HulkHash())
        Assert.True(enemy.Position.DistanceTo(Game.Player.Character.Position) < 30)
    End Sub
End Class
