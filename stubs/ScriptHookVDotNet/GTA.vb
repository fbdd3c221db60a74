' A plain stand-in for the game's script host (GTA: script, game, player, UI, models, cameras, tasks,
' weapons, enums), written for this project; not the real host.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA

    Public Enum BlipColor
        Green = 2
    End Enum

    Public Enum BlipSprite
        Standard = 1
    End Enum

    Public Enum Bone
        SKEL_L_Foot = &H3779
        SKEL_R_Foot = &HCC4D
        SKEL_R_Hand = &HDEAD
    End Enum

    Public Enum CameraShake
        MediumExplosion = 2
        SkyDiving = 8
    End Enum

    Public Enum IntersectOptions
        Everything = -1
        Map = 1
    End Enum

    Public Enum MarkerType
        UpsideDownCone = 0
    End Enum

    Public Enum VehicleSeat
        Any = -2
        Driver = -1
    End Enum

    Public Enum VehicleWindow
        FrontLeftWindow = 0
        FrontRightWindow = 1
        BackLeftWindow = 2
        BackRightWindow = 3
    End Enum

    Public Enum VehicleDoor
        FrontLeftDoor = 0
    End Enum

    Public Enum VehicleColor
        MetallicBlack = 0
    End Enum

    Public Enum WeaponHash As UInteger
        CarbineRifle = &H83BF0278UI
        AssaultRifle = &HBFEFFF6DUI
    End Enum

    Public Enum Weather
        ThunderStorm = 7
    End Enum

    Public Enum Relationship
        Hate = 5
    End Enum

    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler
        Public Property Interval As Integer

        ''' <summary>
        ''' Wait sleeps the calling thread for ms when ms is positive and then calls World.Simulate;
        ''' in the real host it instead yields the script back to the game so frames keep running,
        ''' and Wait(0) still gives up one frame.
        ''' </summary>
        Public Shared Sub Wait(ms As Integer)
            If ms > 0 Then Threading.Thread.Sleep(ms)
            World.Simulate()
        End Sub

        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub RaiseKeyDown(k As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(k Or Game.Modifiers()))
        End Sub

        Public Sub RaiseKeyUp(k As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(k Or Game.Modifiers()))
        End Sub
    End Class

    Public NotInheritable Class Game
        Friend Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        Friend Shared KeyboardCancelled As Boolean
        Friend Shared FrameTime As Single = 1.0F / 60
        Private Shared ReadOnly Held As New HashSet(Of Keys)
        Private Shared ReadOnly Controls As New Dictionary(Of Integer, Long)
        Private Shared ReadOnly ThePlayer As New Player()

        Public Shared Property UsingPad As Boolean
        Public Shared Property KeyboardText As String

        Public Shared ReadOnly Property Player As Player
            Get
                Return ThePlayer
            End Get
        End Property

        Public Shared ReadOnly Property GameTime As Integer
            Get
                Return CInt(Clock.ElapsedMilliseconds)
            End Get
        End Property

        Public Shared ReadOnly Property FPS As Single
            Get
                ' FPS is fixed at 60 in this stub, while the real host works it out from the time
                ' of the last frame.
                Return 60
            End Get
        End Property

        Public Shared ReadOnly Property LastFrameTime As Single
            Get
                Return FrameTime
            End Get
        End Property

        ''' <summary>
        ''' Both fades have empty bodies here; in the real host they fade the screen over time
        ''' milliseconds.
        ''' </summary>
        Public Shared Sub FadeScreenIn(time As Integer)
        End Sub

        Public Shared Sub FadeScreenOut(time As Integer)
        End Sub

        ''' <summary>
        ''' Reports only keys put into Held by PressKey, not the physical keyboard state that the
        ''' real host reads.
        ''' </summary>
        Public Shared Function IsKeyPressed(k As Keys) As Boolean
            SyncLock Held
                Return Held.Contains(k)
            End SyncLock
        End Function

        Public Shared Sub PressKey(k As Keys)
            SyncLock Held
                Held.Add(k)
            End SyncLock
        End Sub

        Public Shared Sub ReleaseKey(k As Keys)
            SyncLock Held
                Held.Remove(k)
            End SyncLock
        End Sub

        Friend Shared Function Modifiers() As Keys
            Dim m As Keys = Keys.None
            If IsKeyPressed(Keys.ShiftKey) OrElse IsKeyPressed(Keys.LShiftKey) OrElse IsKeyPressed(Keys.RShiftKey) Then m = m Or Keys.Shift
            If IsKeyPressed(Keys.ControlKey) OrElse IsKeyPressed(Keys.LControlKey) OrElse IsKeyPressed(Keys.RControlKey) Then m = m Or Keys.Control
            If IsKeyPressed(Keys.Menu) OrElse IsKeyPressed(Keys.LMenu) OrElse IsKeyPressed(Keys.RMenu) Then m = m Or Keys.Alt
            Return m
        End Function

        ' Per control: {held until (ms), tick its press was first seen (-1 none), tick its release was first seen (-1 none)}
        Public Shared Sub PressControl(id As Integer, ms As Integer)
            SyncLock Controls
                Controls(id) = Clock.ElapsedMilliseconds + ms
            End SyncLock
        End Sub

        Friend Shared Function ControlPressed(id As Integer) As Boolean
            SyncLock Controls
                Dim until As Long
                Return Controls.TryGetValue(id, until) AndAlso Clock.ElapsedMilliseconds < until
            End SyncLock
        End Function

        Public Shared Sub CancelKeyboard()
            KeyboardCancelled = True
        End Sub
    End Class

    Public Class Player
        Friend _wanted As Integer
        Friend Ped As Ped

        Public ReadOnly Property Character As Ped
            Get
                If Ped Is Nothing Then World.MakePlayerPed()
                Return Ped
            End Get
        End Property

        Public Property WantedLevel As Integer
            Get
                Return _wanted
            End Get
            Set(value As Integer)
                If value <> _wanted Then UI.Print("wanted level " & value)
                _wanted = value
            End Set
        End Property
    End Class

    Public NotInheritable Class UI
        Public Const WIDTH As Integer = 1280
        Public Const HEIGHT As Integer = 720
        Public Shared ReadOnly Messages As New List(Of String)

        Friend Shared Sub Print(text As String)
            Dim line As String = "[host] " & text
            SyncLock Messages
                Messages.Add(line)
            End SyncLock
            Console.Out.WriteLine(line)
        End Sub

        Public Shared Sub ShowSubtitle(message As String)
            Print("subtitle: " & message)
        End Sub

        ''' <summary>
        ''' Projects through a pinhole camera set by the player's heading only, ignoring pitch and
        ''' roll, whereas the real host asks the game to project with its actual camera. With the
        ''' fixed 50° field of view the focal length is 360 / tan 25° ≈ 772, so a point 10 m ahead
        ''' and 1 m to the right lands near x = 640 + 77 = 717.
        ''' </summary>
        Public Shared Function WorldToScreen(position As Vector3) As Point
            Dim f As Vector3 = GameplayCamera.Direction
            Dim r As New Vector3(f.Y, -f.X, 0)
            Dim d As Vector3 = position - GameplayCamera.Position
            Dim depth As Single = d.X * f.X + d.Y * f.Y
            If depth <= 0.1 Then Return Point.Empty
            Dim focal As Double = (HEIGHT / 2) / System.Math.Tan(GameplayCamera.FieldOfView / 2 * System.Math.PI / 180)
            Dim x As Integer = CInt(WIDTH / 2 + focal * (d.X * r.X + d.Y * r.Y) / depth)
            Dim y As Integer = CInt(HEIGHT / 2 - focal * d.Z / depth)
            If x < 0 OrElse x > WIDTH OrElse y < 0 OrElse y > HEIGHT Then Return Point.Empty
            Return New Point(x, y)
        End Function
    End Class

    Friend Enum ModelKind
        Prop
        Ped
        Car
        Heli
        Plane
        Bike
        Bicycle
        Train
    End Enum

    Friend Class ModelInfo
        Public Name As String
        Public Kind As ModelKind
        Public PedType As Integer = 4
    End Class

    Public Structure Model
        Private ReadOnly _hash As Integer
        Private Shared Table As Dictionary(Of Integer, ModelInfo)

        Public Sub New(hash As Integer)
            _hash = hash
        End Sub

        Public Sub New(name As String)
            _hash = Joaat(name)
        End Sub

        Friend Shared Function Joaat(s As String) As Integer
            Dim h As UInteger = 0
            For Each ch As Char In s.ToLowerInvariant()
                h = CUInt((CULng(h) + AscW(ch)) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function

        Friend Shared Function Info(hash As Integer) As ModelInfo
            SyncLock GetType(Model)
                If Table Is Nothing Then
                    Table = New Dictionary(Of Integer, ModelInfo)
                    Dim groups As String() = {
                        "Ped:player_zero player_one player_two mp_m_freemode_01 mp_f_freemode_01 a_m_y_skater_01 a_m_y_business_01 a_f_y_tourist_01 u_m_y_zombie_01",
                        "Cop:s_m_y_cop_01 s_f_y_cop_01 s_m_y_sheriff_01 s_m_y_hwaycop_01",
                        "Swat:s_m_y_swat_01",
                        "Army:s_m_y_marine_01 s_m_y_marine_02 s_m_y_marine_03 s_m_m_marine_01 s_m_y_armymech_01 s_m_y_blackops_01",
                        "Car:stretch adder sultan police police2 police3 sheriff fbi barracks crusader insurgent insurgent2 rhino tanker",
                        "Heli:buzzard buzzard2 valkyrie savage annihilator polmav maverick frogger cargobob",
                        "Plane:mammatus cuban800 duster lazer titan jet velum",
                        "Bike:bati akuma sanchez pcj policeb",
                        "Bicycle:bmx scorcher cruiser tribike",
                        "Train:freight freightcar freightcont1 freightcont2 freightgrain tankercar metrotrain",
                        "Prop:prop_asteroid_01 prop_test_boulder_01 prop_test_boulder_02 prop_test_boulder_03 prop_test_boulder_04"}
                    For Each g As String In groups
                        Dim kindName As String = g.Split(":"c)(0)
                        For Each n As String In g.Split(":"c)(1).Split(" "c)
                            Dim mi As New ModelInfo With {.Name = n}
                            Select Case kindName
                                Case "Cop" : mi.Kind = ModelKind.Ped : mi.PedType = 6
                                Case "Swat" : mi.Kind = ModelKind.Ped : mi.PedType = 27
                                Case "Army" : mi.Kind = ModelKind.Ped : mi.PedType = 29
                                Case Else : mi.Kind = CType([Enum].Parse(GetType(ModelKind), kindName), ModelKind)
                            End Select
                            Table(Joaat(n)) = mi
                        Next
                    Next
                End If
                Dim r As ModelInfo = Nothing
                If Table.TryGetValue(hash, r) Then Return r
                Return New ModelInfo With {.Kind = ModelKind.Prop}
            End SyncLock
        End Function

        ' Unknown models take the kind they were first created as.
        Friend Shared Sub Learn(hash As Integer, kind As ModelKind)
            Info(hash)
            SyncLock GetType(Model)
                If Not Table.ContainsKey(hash) Then Table(hash) = New ModelInfo With {.Kind = kind}
            End SyncLock
        End Sub

        ''' <summary>
        ''' A hash missing from Table counts as a prop here unless Learn recorded another kind; the
        ''' real host asks the game what type the model is.
        ''' </summary>
        Friend ReadOnly Property Kind As ModelKind
            Get
                Return Info(_hash).Kind
            End Get
        End Property

        Public ReadOnly Property Hash As Integer
            Get
                Return _hash
            End Get
        End Property

        Public ReadOnly Property IsPed As Boolean
            Get
                Return Kind = ModelKind.Ped
            End Get
        End Property
        Public ReadOnly Property IsHelicopter As Boolean
            Get
                Return Kind = ModelKind.Heli
            End Get
        End Property
        Public ReadOnly Property IsPlane As Boolean
            Get
                Return Kind = ModelKind.Plane
            End Get
        End Property
        Public ReadOnly Property IsBike As Boolean
            Get
                Return Kind = ModelKind.Bike
            End Get
        End Property
        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return Kind = ModelKind.Bicycle
            End Get
        End Property
        Public ReadOnly Property IsTrain As Boolean
            Get
                Return Kind = ModelKind.Train
            End Get
        End Property

        ''' <summary>
        ''' Empty here; the real host asks the game to start streaming the model in.
        ''' </summary>
        Public Sub Request()
        End Sub

        ''' <summary>
        ''' Sizes are fixed per kind in this stub, so two car models measure the same; the real host
        ''' reads each loaded model's own bounding box.
        ''' </summary>
        Public Function GetDimensions() As Vector3
            Select Case Kind
                Case ModelKind.Ped : Return New Vector3(0.6F, 0.6F, 1.8F)
                Case ModelKind.Car : Return New Vector3(2, 5, 1.5F)
                Case ModelKind.Heli : Return New Vector3(3, 12, 4)
                Case ModelKind.Plane : Return New Vector3(12, 10, 3.5F)
                Case ModelKind.Bike : Return New Vector3(0.8F, 2.1F, 1.2F)
                Case ModelKind.Bicycle : Return New Vector3(0.6F, 1.8F, 1.2F)
                Case ModelKind.Train : Return New Vector3(3, 18, 4.5F)
                Case Else : Return New Vector3(1, 1, 1)
            End Select
        End Function

        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash)
        End Operator
        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a._hash = b._hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a._hash <> b._hash
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Model AndAlso DirectCast(obj, Model)._hash = _hash
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _hash
        End Function
        Public Overrides Function ToString() As String
            Dim n As String = Info(_hash).Name
            Return If(n, "0x" & _hash.ToString("X8"))
        End Function
    End Structure

    Public Class Blip
        Public Property Color As BlipColor
        Public Property Sprite As BlipSprite
        Friend Removed As Boolean

        ''' <summary>
        ''' Only sets a flag here; the real host deletes the blip from the map.
        ''' </summary>
        Public Sub Remove()
            Removed = True
        End Sub

        Public Function Exists() As Boolean
            Return Not Removed
        End Function
    End Class

    Public Class Camera
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property FieldOfView As Single
        Public Property IsActive As Boolean
        Friend Destroyed As Boolean

        Public Sub Destroy()
            Destroyed = True
            IsActive = False
        End Sub
    End Class

    Public NotInheritable Class GameplayCamera
        Public Shared ReadOnly Property Position As Vector3
            Get
                Dim p As Ped = Game.Player.Character
                ' Placed 4 m behind and 1.5 m above the player along its heading; the real host
                ' reads the game camera, which the player can turn freely.
                Return p.Position - Direction * 4 + New Vector3(0, 0, 1.5F)
            End Get
        End Property

        Public Shared ReadOnly Property Direction As Vector3
            Get
                Return Game.Player.Character.ForwardVector
            End Get
        End Property

        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return New Vector3(0, 0, Game.Player.Character.Heading)
            End Get
        End Property

        Public Shared ReadOnly Property FieldOfView As Single
            Get
                ' Fixed at 50 here; the real host reads the gameplay camera's current field of
                ' view.
                Return 50
            End Get
        End Property

        ''' <summary>
        ''' Shake and StopShaking only print here; the real host shakes the gameplay camera.
        ''' </summary>
        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
            UI.Print("camera shake " & shakeType.ToString() & " " & amplitude)
        End Sub

        Public Shared Sub StopShaking()
            UI.Print("camera shake stopped")
        End Sub
    End Class

    Public Class RaycastResult
        Public ReadOnly Property DitHitAnything As Boolean
        Public ReadOnly Property DitHitEntity As Boolean
        Public ReadOnly Property HitEntity As Entity
        Public ReadOnly Property HitCoords As Vector3

        Friend Sub New(hitAnything As Boolean, ent As Entity, coords As Vector3)
            DitHitAnything = hitAnything
            DitHitEntity = ent IsNot Nothing
            HitEntity = ent
            HitCoords = coords
        End Sub
    End Class

    Public Class Tasks
        Private ReadOnly _ped As Ped
        Public ReadOnly Calls As New List(Of String)

        Friend Sub New(p As Ped)
            _ped = p
        End Sub

        ''' <summary>
        ''' Tasks are only logged here; the real host hands each one to the ped's AI.
        ''' </summary>
        Private Sub Record(text As String)
            Calls.Add(text)
            UI.Print("ped #" & _ped.Handle & " task " & text)
        End Sub

        Public Sub ClearAll()
            _ped.Anims.Clear()
            Record("ClearAll")
        End Sub
        Public Sub ClearAllImmediately()
            _ped.Anims.Clear()
            Record("ClearAllImmediately")
        End Sub
        Public Sub ClearAnimation(animSet As String, animName As String)
            _ped.Anims.Remove(animSet & "/" & animName)
            Record("ClearAnimation " & animSet & "/" & animName)
        End Sub
        Public Sub ClearSecondary()
            Record("ClearSecondary")
        End Sub
        Public Sub Cower(duration As Integer)
            Record("Cower " & duration)
        End Sub
        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single)
            Record("CruiseWithVehicle #" & If(vehicle Is Nothing, 0, vehicle.Handle) & " " & speed)
        End Sub
        Public Sub FightAgainst(target As Ped)
            Record("FightAgainst #" & If(target Is Nothing, 0, target.Handle))
        End Sub
        Public Sub FleeFrom(position As Vector3, duration As Integer)
            Record("FleeFrom " & position.ToString() & " " & duration)
        End Sub
        Public Sub LookAt(target As Entity)
            Record("LookAt #" & If(target Is Nothing, 0, target.Handle))
        End Sub
        Public Sub TurnTo(target As Entity)
            Record("TurnTo #" & If(target Is Nothing, 0, target.Handle))
        End Sub
    End Class

    Public Class Weapon
        Public ReadOnly Property Hash As WeaponHash
        Public Property Ammo As Integer

        Friend Sub New(hash As WeaponHash, ammo As Integer)
            Me.Hash = hash
            Me.Ammo = ammo
        End Sub
    End Class

    Public Class WeaponCollection
        Friend ReadOnly Owned As New List(Of Weapon)
        Private _current As Weapon

        Public ReadOnly Property Current As Weapon
            Get
                If _current Is Nothing OrElse Not Owned.Contains(_current) Then _current = New Weapon(Nothing, 0)
                Return _current
            End Get
        End Property

        Friend Function Find(hash As WeaponHash) As Weapon
            Return Owned.FirstOrDefault(Function(w) w.Hash = hash)
        End Function

        ''' <summary>
        ''' isAmmoLoaded is ignored in this stub.
        ''' </summary>
        Public Function Give(hash As WeaponHash, ammo As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Weapon
            Dim w As Weapon = Find(hash)
            If w Is Nothing Then
                w = New Weapon(hash, ammo)
                Owned.Add(w)
            Else
                w.Ammo += ammo
            End If
            If equipNow Then _current = w
            Return w
        End Function

        Public Function HasWeapon(hash As WeaponHash) As Boolean
            Return Find(hash) IsNot Nothing
        End Function

        Public Sub Remove(weapon As Weapon)
            If weapon IsNot Nothing Then Owned.RemoveAll(Function(w) w.Hash = weapon.Hash)
        End Sub

        Public Sub RemoveAll()
            Owned.Clear()
        End Sub
    End Class

End Namespace
