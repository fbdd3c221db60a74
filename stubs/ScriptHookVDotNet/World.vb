' A plain stand-in for the game's script host (GTA: the world and its entities), written for this project;
' not the real host. Entities live in an in-memory list; positions move in World.Advance.
Imports System.Drawing
Imports GTA.Math

Namespace GTA

    Public Class ExplosionInfo
        Public Property Position As Vector3
        Public Property Type As Integer
        Public Property Time As Integer
    End Class

    Friend Class AnimState
        Public Start As Long
        Public BasePhase As Single
        Public Speed As Single = 1
        Public Duration As Single
        Public [Loop] As Boolean

        Public Function Phase(now As Long) As Single
            Dim p As Single = BasePhase + (now - Start) * Speed / Duration
            If [Loop] Then Return p - CSng(System.Math.Floor(p))
            Return System.Math.Min(p, 1.0F)
        End Function

        Public Function Ended(now As Long) As Boolean
            Return Not [Loop] AndAlso BasePhase + (now - Start) * Speed / Duration >= 1
        End Function
    End Class

    Public Class Entity
        Friend _pos As Vector3
        Friend _vel As Vector3
        Friend _rot As Vector3
        Friend _model As Model
        Friend AttachedTo As Entity
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3
        ' Whether the attachment keeps collision (ATTACH_ENTITY_TO_ENTITY's collision argument); shape tests miss an attached entity without it.
        Friend AttachCollision As Boolean
        Friend Carrier As Vehicle
        Friend Deleted As Boolean
        Friend Collision As Boolean = True
        Friend Collided As Boolean
        Friend Mass As Single
        Friend ExplosionProof As Boolean
        Friend ReadOnly Damagers As New HashSet(Of Entity)

        Public ReadOnly Property Handle As Integer
        Public Property Health As Integer
        Public Property MaxHealth As Integer
        Public Property IsVisible As Boolean = True
        Public Property Alpha As Integer = 255
        Public Property FreezePosition As Boolean

        Friend Sub New(handle As Integer, model As Model, position As Vector3, heading As Single, health As Integer)
            Me.Handle = handle
            _model = model
            _pos = position
            _rot = New Vector3(0, 0, heading)
            Me.Health = health
            MaxHealth = health
        End Sub

        Public ReadOnly Property Model As Model
            Get
                Return _model
            End Get
        End Property

        Public Property Position As Vector3
            Get
                If Carrier IsNot Nothing Then Return Carrier.Position
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetInWorldCoords(AttachOffset)
                Return _pos
            End Get
            Set(value As Vector3)
                If Carrier Is Nothing AndAlso AttachedTo Is Nothing Then _pos = value
            End Set
        End Property

        Public Property Velocity As Vector3
            Get
                If Carrier IsNot Nothing Then Return Carrier.Velocity
                If AttachedTo IsNot Nothing Then Return AttachedTo.Velocity
                Return _vel
            End Get
            Set(value As Vector3)
                _vel = value
            End Set
        End Property

        Public Property Rotation As Vector3
            Get
                If Carrier IsNot Nothing Then Return Carrier.Rotation
                If AttachedTo IsNot Nothing Then Return AttachedTo.Rotation + AttachRotation
                Return _rot
            End Get
            Set(value As Vector3)
                _rot = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Dim h As Single = Rotation.Z Mod 360
                Return If(h < 0, h + 360, h)
            End Get
            Set(value As Single)
                _rot.Z = value
            End Set
        End Property

        Friend ReadOnly Property ForwardVector As Vector3
            Get
                Dim h As Double = Heading * System.Math.PI / 180
                Return New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
            End Get
        End Property

        Friend ReadOnly Property Radius As Single
            Get
                Dim d As Vector3 = _model.GetDimensions()
                If TypeOf Me Is Ped Then d = New Vector3(0.6F, 0.6F, 1.8F)
                Return 0.5F * System.Math.Max(d.X, System.Math.Max(d.Y, d.Z))
            End Get
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Health <= 0
            End Get
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Not IsDead
            End Get
        End Property

        Public ReadOnly Property IsInAir As Boolean
            Get
                If Carrier IsNot Nothing Then Return Carrier.IsInAir
                Return AttachedTo Is Nothing AndAlso Position.Z - World.GroundZ > 0.5
            End Get
        End Property

        ''' <summary>
        ''' This is always false here. The game reports whether the entity is actually in water.
        ''' </summary>
        Public ReadOnly Property IsInWater As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsOnScreen As Boolean
            Get
                ' Only the distance from the gameplay camera counts, up to 150 m, not whether the
                ' entity is in view as in the game.
                Return Position.DistanceTo(GameplayCamera.Position) <= 150
            End Get
        End Property

        Public Shared Function Exists(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso Not entity.Deleted
        End Function

        Public Sub Delete()
            World.Remove(Me)
        End Sub

        ''' <summary>
        ''' This does nothing here. In the game it hands the entity back to the engine for cleanup.
        ''' </summary>
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        Public Sub ResetAlpha()
            Alpha = 255
        End Sub

        Public Function AddBlip() As Blip
            Return New Blip()
        End Function

        Public Sub ApplyForce(direction As Vector3)
            ApplyForce(direction, Vector3.Zero)
        End Sub

        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            Dim mass As Single = 1
            Select Case _model.Kind
                Case ModelKind.Car : mass = 2
                Case ModelKind.Heli, ModelKind.Plane : mass = 4
                Case ModelKind.Train : mass = 20
            End Select
            If TypeOf Me Is Ped Then mass = 1
            If Me.Mass > 0 Then mass = Me.Mass
            _vel = _vel + direction * (1 / mass)
        End Sub

        Public Sub AttachTo(entity As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            If entity Is Nothing OrElse entity Is Me Then Return
            AttachedTo = entity
            AttachOffset = position
            AttachRotation = rotation
            _vel = Vector3.Zero
        End Sub

        Public Sub Detach()
            If AttachedTo Is Nothing Then Return
            Dim p As Vector3 = Position, r As Vector3 = Rotation, v As Vector3 = AttachedTo.Velocity
            AttachedTo = Nothing
            _pos = p : _rot = r : _vel = v
        End Sub

        Public Function IsAttached() As Boolean
            Return AttachedTo IsNot Nothing
        End Function

        Public Function GetEntityAttachedTo() As Entity
            Return AttachedTo
        End Function

        Public Function IsTouching(entity As Entity) As Boolean
            If entity Is Nothing OrElse entity Is Me Then Return False
            Return Position.DistanceTo(entity.Position) <= Radius + entity.Radius + 0.2
        End Function

        Public Function HasBeenDamagedBy(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso Damagers.Contains(entity)
        End Function

        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Dim h As Double = Heading * System.Math.PI / 180
            Dim c As Single = CSng(System.Math.Cos(h)), s As Single = CSng(System.Math.Sin(h))
            Return Position + New Vector3(offset.X * c - offset.Y * s, offset.X * s + offset.Y * c, offset.Z)
        End Function

        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim h As Double = Heading * System.Math.PI / 180
            Dim c As Single = CSng(System.Math.Cos(h)), s As Single = CSng(System.Math.Sin(h))
            Dim d As Vector3 = worldCoords - Position
            Return New Vector3(d.X * c + d.Y * s, -d.X * s + d.Y * c, d.Z)
        End Function

        Friend Sub Damage(amount As Integer, owner As Entity)
            If owner IsNot Nothing Then Damagers.Add(owner)
            Dim wasAlive As Boolean = IsAlive
            Health = System.Math.Max(0, Health - amount)
            UI.Print(Describe(False) & " damaged " & amount & If(owner Is Nothing, "", " by #" & owner.Handle) & " (health " & Health & ")")
            If wasAlive AndAlso IsDead Then UI.Print(Describe(False) & " killed")
        End Sub

        Friend Function Describe(full As Boolean) As String
            Dim kind As String = If(TypeOf Me Is Ped, "ped", If(TypeOf Me Is Vehicle, "vehicle", "prop"))
            Dim s As String = kind & " #" & Handle
            If Not full Then Return s
            s &= " " & _model.ToString() & " at " & Position.ToString() & " health " & Health & "/" & MaxHealth
            If Me Is Game.Player.Ped Then s &= " player"
            If IsDead Then s &= " dead"
            If Not IsVisible Then s &= " invisible"
            If FreezePosition Then s &= " frozen"
            If AttachedTo IsNot Nothing Then s &= " attached to #" & AttachedTo.Handle
            If Carrier IsNot Nothing Then s &= " in vehicle #" & Carrier.Handle
            Dim p As Ped = TryCast(Me, Ped)
            If p IsNot Nothing Then
                If p.IsRagdoll Then s &= " ragdoll"
                For Each a As String In p.Anims.Keys
                    s &= " anim " & a
                Next
            End If
            Return s
        End Function

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Entity AndAlso Me = DirectCast(obj, Entity)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
    End Class

    Public Class Ped
        Inherits Entity

        Friend ReadOnly Anims As New Dictionary(Of String, AnimState)
        Friend RagdollUntil As Long
        Friend Seat As Integer
        Friend ReadOnly Variations As New Dictionary(Of Integer, Integer())
        Friend ReadOnly PedProps As New Dictionary(Of Integer, Integer())
        Public ReadOnly Property Task As Tasks
        Public ReadOnly Property Weapons As New WeaponCollection()
        Public Property CanRagdoll As Boolean = True
        Public Property AlwaysKeepTask As Boolean
        Public Property RelationshipGroup As Integer = GTA.Model.Joaat("CIVMALE")

        Friend Sub New(handle As Integer, model As Model, position As Vector3, heading As Single)
            MyBase.New(handle, model, position, heading, 200)
            Task = New Tasks(Me)
        End Sub

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                If Carrier IsNot Nothing AndAlso Exists(Carrier) Then Return Carrier
                Return Nothing
            End Get
        End Property

        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return Game.Clock.ElapsedMilliseconds < RagdollUntil
            End Get
        End Property

        ''' <summary>
        ''' This is always true here. The game reads it from the ped's type, so animals report false
        ''' there.
        ''' </summary>
        Public ReadOnly Property IsHuman As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' This and IsGettingIntoAVehicle are fixed at false here. No getting-up or
        ''' vehicle-entering state is kept, unlike in the game.
        ''' </summary>
        Public ReadOnly Property IsGettingUp As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub Kill()
            If IsAlive Then UI.Print(Describe(False) & " killed")
            Health = 0
        End Sub

        ''' <summary>
        ''' This does nothing here, unlike the game, which removes blood from the ped.
        ''' </summary>
        Public Sub ClearBloodDamage()
        End Sub

        ''' <summary>
        ''' Feet give the ped's position, and every other bone a point 1 m above it, not the bone's
        ''' real place as in the game.
        ''' </summary>
        Public Function GetBoneCoord(boneId As Bone) As Vector3
            If boneId = Bone.SKEL_L_Foot OrElse boneId = Bone.SKEL_R_Foot Then Return Position
            Return Position + New Vector3(0, 0, 1)
        End Function

        Friend Sub Ragdoll(ms As Integer)
            If Not CanRagdoll Then Return
            RagdollUntil = Game.Clock.ElapsedMilliseconds + ms
            UI.Print(Describe(False) & " ragdoll " & ms & " ms")
        End Sub

        Friend Sub EnterVehicle(v As Vehicle, seatIndex As Integer)
            LeaveVehicle()
            If v Is Nothing Then Return
            If v.Occupants.ContainsKey(seatIndex) Then v.Occupants(seatIndex).LeaveVehicle()
            AttachedTo = Nothing
            Carrier = v
            Seat = seatIndex
            v.Occupants(seatIndex) = Me
        End Sub

        Friend Sub LeaveVehicle()
            If Carrier Is Nothing Then Return
            Dim v As Vehicle = Carrier
            _pos = v.GetOffsetInWorldCoords(New Vector3(-2, 0, 0))
            _rot = v.Rotation
            v.Occupants.Remove(Seat)
            Carrier = Nothing
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Friend ReadOnly Occupants As New Dictionary(Of Integer, Ped)
        Public Property CustomPrimaryColor As Color
        Public Property CustomSecondaryColor As Color
        Public Property PrimaryColor As VehicleColor
        Public Property SecondaryColor As VehicleColor
        Public Property EngineRunning As Boolean
        Public Property Livery As Integer
        Public Property PetrolTankHealth As Single = 1000

        Friend Sub New(handle As Integer, model As Model, position As Vector3, heading As Single)
            MyBase.New(handle, model, position, heading, 1000)
        End Sub

        Public Property Speed As Single
            Get
                Return Velocity.Length()
            End Get
            Set(value As Single)
                Velocity = ForwardVector * value
            End Set
        End Property

        Public ReadOnly Property IsOnAllWheels As Boolean
            Get
                Return Position.Z - World.GroundZ <= 0.5
            End Get
        End Property

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            Occupants.TryGetValue(CInt(seat), p)
            Return p
        End Function

        Public Function PlaceOnGround() As Boolean
            If AttachedTo Is Nothing Then _pos.Z = World.GroundZ
            Return True
        End Function

        ''' <summary>
        ''' This and SmashWindow only print a line. The vehicle's model and state do not change,
        ''' unlike in the game.
        ''' </summary>
        Public Sub BreakDoor(door As VehicleDoor)
            UI.Print(Describe(False) & " door " & door.ToString() & " broken")
        End Sub

        Public Sub SmashWindow(window As VehicleWindow)
            UI.Print(Describe(False) & " window " & window.ToString() & " smashed")
        End Sub

        ''' <summary>
        ''' This only sets health to 0 and stops the engine. No explosion is added, so nearby peds
        ''' take no harm, unlike the game's blast.
        ''' </summary>
        Public Sub Explode()
            UI.Print(Describe(False) & " exploded")
            Health = 0
            EngineRunning = False
        End Sub
    End Class

    Public Class Prop
        Inherits Entity

        Friend Sub New(handle As Integer, model As Model, position As Vector3, heading As Single)
            MyBase.New(handle, model, position, heading, 1000)
        End Sub
    End Class

    Public NotInheritable Class World
        Friend Shared ReadOnly Gate As New Object()
        Private Shared ReadOnly Entities As New List(Of Entity)
        Private Shared NextHandle As Integer = 1
        Private Shared LastAdvance As Long = -1
        Private Shared _weather As Weather
        Private Shared _dayTime As TimeSpan = TimeSpan.FromHours(12)
        Private Shared _renderingCamera As Camera
        Friend Shared ReadOnly Cameras As New List(Of Camera)
        Friend Shared ReadOnly Relations As New Dictionary(Of String, Integer)

        Friend Shared Property GroundZ As Single
        Public Shared ReadOnly Explosions As New List(Of ExplosionInfo)

        Friend Shared Function NewHandle() As Integer
            SyncLock Gate
                NextHandle += 1
                Return NextHandle - 1
            End SyncLock
        End Function

        Private Shared Function Add(Of T As Entity)(e As T) As T
            SyncLock Gate
                Entities.Add(e)
            End SyncLock
            Return e
        End Function

        Friend Shared Function Snapshot() As Entity()
            SyncLock Gate
                Return Entities.ToArray()
            End SyncLock
        End Function

        Friend Shared Function FindHandle(handle As Integer) As Entity
            Return Snapshot().FirstOrDefault(Function(e) e.Handle = handle)
        End Function

        Friend Shared Sub Remove(e As Entity)
            If e.Deleted Then Return
            e.Deleted = True
            SyncLock Gate
                Entities.Remove(e)
            End SyncLock
            For Each o As Entity In Snapshot()
                If o.AttachedTo Is e Then o.Detach()
                If o.Carrier Is e Then DirectCast(o, Ped).LeaveVehicle()
            Next
            Dim p As Ped = TryCast(e, Ped)
            If p IsNot Nothing Then p.LeaveVehicle()
        End Sub

        Friend Shared Sub MakePlayerPed()
            Dim p As Ped = Add(New Ped(NewHandle(), New Model("player_zero"), Vector3.Zero, 0))
            p.RelationshipGroup = GTA.Model.Joaat("PLAYER")
            Game.Player.Ped = p
        End Sub

        Public Shared Sub Reset()
            SyncLock Gate
                For Each e As Entity In Entities : e.Deleted = True : Next
                Entities.Clear()
                Explosions.Clear()
                Cameras.Clear()
                Relations.Clear()
            End SyncLock
            SyncLock Native.Function.Calls
                Native.Function.Calls.Clear()
            End SyncLock
            Native.Function.ResetState()
            _renderingCamera = Nothing
            Game.Player._wanted = 0
            LastAdvance = Game.Clock.ElapsedMilliseconds
            MakePlayerPed()
        End Sub

        ' A new frame: the text drawn in the last one is shown, and the world moves on.
        Public Shared Sub Advance()
            Native.Function.EndFrame()
            Simulate()
        End Sub

        ' Moves the world on; a script's Wait does only this, so the text it draws in one tick is one screen.
        Friend Shared Sub Simulate()
            Dim now As Long = Game.Clock.ElapsedMilliseconds
            Dim dt As Single = If(LastAdvance < 0, 0, (now - LastAdvance) / 1000.0F)
            LastAdvance = now
            If dt > 0 Then Game.FrameTime = dt
            Dim all As Entity() = Snapshot()
            Dim remaining As Single = System.Math.Min(dt, 10)
            Do While remaining > 0
                Dim [step] As Single = System.Math.Min(remaining, 0.05F)
                remaining -= [step]
                For Each e As Entity In all
                    If e Is Game.Player.Ped Then Walk(Game.Player.Ped)
                    If e.AttachedTo Is Nothing AndAlso e.Carrier Is Nothing AndAlso Not e.FreezePosition Then Move(e, [step])
                Next
            Loop
            For Each e As Entity In all
                If e.Collision AndAlso e.AttachedTo Is Nothing AndAlso e.Carrier Is Nothing AndAlso e._vel.Length() > 0.5 Then
                    For Each o As Entity In all
                        If o.Collision AndAlso o.AttachedTo IsNot e AndAlso e.IsTouching(o) Then
                            e.Collided = True : o.Collided = True
                        End If
                    Next
                End If
                Dim p As Ped = TryCast(e, Ped)
                If p IsNot Nothing Then
                    For Each key As String In p.Anims.Keys.ToList()
                        If p.Anims(key).Ended(now) Then p.Anims.Remove(key)
                    Next
                End If
            Next
        End Sub

        ' The player's ped walks forward along its heading while INPUT_MOVE_UP_ONLY (32) is held, and runs
        ' with INPUT_SPRINT (21) too; a faster velocity that a script gave it is kept.
        Private Shared Sub Walk(p As Ped)
            If Not Game.ControlPressed(32) OrElse p.IsInAir OrElse p.IsRagdoll OrElse p.IsDead Then Return
            Dim f As Vector3 = p.ForwardVector
            Dim speed As Single = If(Game.ControlPressed(21), 7, 1.5F)
            Dim along As Single = p._vel.X * f.X + p._vel.Y * f.Y
            If along < speed Then p._vel = p._vel + f * (speed - along)
        End Sub

        Private Shared Sub Move(e As Entity, dt As Single)
            Dim flying As Boolean = (e._model.IsHelicopter OrElse e._model.IsPlane) AndAlso e.IsAlive
            If Not flying Then e._vel.Z -= 9.8F * dt
            e._pos = e._pos + e._vel * dt
            e.Collided = False
            If e._pos.Z <= GroundZ Then
                e._pos.Z = GroundZ
                If e._vel.Z < 0 Then e._vel.Z = 0
                Dim k As Single = System.Math.Max(0, 1 - 3 * dt)
                e._vel.X *= k : e._vel.Y *= k
                e.Collided = True
            End If
        End Sub

        Public Shared Function Describe() As String
            Dim sb As New System.Text.StringBuilder()
            For Each e As Entity In Snapshot()
                sb.AppendLine(e.Describe(True))
            Next
            Return sb.ToString()
        End Function

        Friend Shared Sub AddExplosion(pos As Vector3, type As Integer, scale As Single, owner As Entity)
            SyncLock Gate
                Explosions.Add(New ExplosionInfo With {.Position = pos, .Type = type, .Time = Game.GameTime})
            End SyncLock
            UI.Print("explosion type " & type & " at " & pos.ToString() & If(owner Is Nothing, "", " owner #" & owner.Handle))
            For Each p As Ped In GetNearbyPeds(pos, 5)
                Dim d As Single = p.Position.DistanceTo(pos)
                If Not p.ExplosionProof Then
                    Dim dmg As Integer = CInt(100 * scale * (1 - d / 5))
                    If dmg > 0 Then p.Damage(dmg, owner)
                End If
                p.Ragdoll(2000)
            Next
        End Sub

        ''' <summary>
        ''' This always creates the entity, with no model check or loading. The real host returns
        ''' null when the model is not of the right kind or cannot be loaded in time.
        ''' </summary>
        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            GTA.Model.Learn(model.Hash, ModelKind.Ped)
            Return Add(New Ped(NewHandle(), model, position, 0))
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return CreateVehicle(model, position, 0)
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3, heading As Single) As Vehicle
            GTA.Model.Learn(model.Hash, ModelKind.Car)
            Return Add(New Vehicle(NewHandle(), model, position, heading))
        End Function

        ''' <summary>
        ''' The dynamic flag is ignored. Placing on the ground just uses the one flat ground height.
        ''' </summary>
        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If placeOnGround Then position.Z = GroundZ
            Return Add(New Prop(NewHandle(), model, position, 0))
        End Function

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            Dim c As New Camera() With {.Position = position, .Rotation = rotation, .FieldOfView = fov}
            SyncLock Gate
                Cameras.Add(c)
            End SyncLock
            Return c
        End Function

        Public Shared Property RenderingCamera As Camera
            Get
                Return _renderingCamera
            End Get
            Set(value As Camera)
                If _renderingCamera IsNot Nothing Then _renderingCamera.IsActive = False
                _renderingCamera = value
                If value IsNot Nothing Then value.IsActive = True
            End Set
        End Property

        Public Shared Property Weather As Weather
            Get
                Return _weather
            End Get
            Set(value As Weather)
                _weather = value
                UI.Print("weather " & value.ToString())
            End Set
        End Property

        Public Shared Property CurrentDayTime As TimeSpan
            Get
                Return _dayTime
            End Get
            Set(value As TimeSpan)
                _dayTime = value
                UI.Print("day time " & value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' Both draw nothing here.
        ''' </summary>
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
        End Sub

        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
        End Sub

        ''' <summary>
        ''' The ground is one flat height everywhere here, so any position gives GroundZ. The street
        ''' search just drops the point onto that height, not onto the nearest road as in the game.
        ''' </summary>
        Public Shared Function GetGroundHeight(position As Vector3) As Single
            Return GroundZ
        End Function

        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return New Vector3(position.X, position.Y, GroundZ)
        End Function

        Private Shared Function Near(Of T As Entity)(position As Vector3, radius As Single, except As Entity) As T()
            Return Snapshot().OfType(Of T)().Where(Function(e) e IsNot except AndAlso e.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Near(Of Entity)(position, radius, Nothing)
        End Function
        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Near(Of Ped)(position, radius, Nothing)
        End Function
        Public Shared Function GetNearbyPeds(ped As Ped, radius As Single) As Ped()
            Return Near(Of Ped)(ped.Position, radius, ped)
        End Function
        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Near(Of Vehicle)(position, radius, Nothing)
        End Function
        Public Shared Function GetNearbyVehicles(ped As Ped, radius As Single) As Vehicle()
            Return Near(Of Vehicle)(ped.Position, radius, Nothing)
        End Function
        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return Near(Of Prop)(position, radius, Nothing)
        End Function

        Public Shared Function GetAllPeds() As Ped()
            Return Snapshot().OfType(Of Ped)().ToArray()
        End Function
        Public Shared Function GetAllVehicles() As Vehicle()
            Return Snapshot().OfType(Of Vehicle)().ToArray()
        End Function
        Public Shared Function GetAllVehicles(model As Model) As Vehicle()
            Return Snapshot().OfType(Of Vehicle)().Where(Function(v) v.Model = model).ToArray()
        End Function
        ''' <summary>
        ''' This is not a line test as in the game. It tests a 0.5 m capsule against each entity's
        ''' bounding sphere, the ground plane is the only map geometry, and every option other than
        ''' Map is treated alike.
        ''' </summary>
        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Return RaycastCapsule(source, target, 0.5F, options, ignoreEntity)
        End Function

        ' A bullet (bullet = True) enters bodies on its way, not one that already holds its start.
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignoreEntity As Entity, Optional bullet As Boolean = False) As RaycastResult
            Dim dir As Vector3 = target - source
            Dim len2 As Single = dir.X * dir.X + dir.Y * dir.Y + dir.Z * dir.Z
            Dim best As Single = 2
            Dim hit As Entity = Nothing
            If source.Z > GroundZ AndAlso target.Z <= GroundZ Then best = (source.Z - GroundZ) / (source.Z - target.Z)
            ' A zero-length capsule is a sphere test at source.
            If options <> IntersectOptions.Map Then
                For Each e As Entity In Snapshot()
                    If e Is ignoreEntity OrElse Not e.Collision OrElse (e.AttachedTo IsNot Nothing AndAlso Not e.AttachCollision) Then Continue For
                    If bullet AndAlso source.DistanceTo(e.Position) <= e.Radius Then Continue For
                    Dim d As Vector3 = e.Position - source
                    Dim t As Single = If(len2 > 0, System.Math.Max(0, System.Math.Min(1, (d.X * dir.X + d.Y * dir.Y + d.Z * dir.Z) / len2)), 0)
                    If t < best AndAlso (source + dir * t).DistanceTo(e.Position) <= radius + e.Radius Then
                        best = t
                        hit = e
                    End If
                Next
            End If
            If best > 1 Then Return New RaycastResult(False, Nothing, Vector3.Zero)
            Return New RaycastResult(True, hit, source + dir * best)
        End Function

        Public Shared Function AddRelationshipGroup(name As String) As Integer
            Return GTA.Model.Joaat(name)
        End Function

        Public Shared Sub SetRelationshipBetweenGroups(relationship As Relationship, group1 As Integer, group2 As Integer)
            SyncLock Gate
                Relations(group1 & ":" & group2) = relationship
                Relations(group2 & ":" & group1) = relationship
            End SyncLock
        End Sub
    End Class

End Namespace
