' A plain stand-in for the game's script host (GTA.Native), written for this project; not the real host.
' Function.Call records every call and answers the few natives whose result the scripts wait on.
Imports GTA.Math

Namespace GTA.Native

    Public Enum Hash As ULong
        ADD_DECAL = &HB302244A1839BDADUL
        ADD_EXPLOSION = &HE3AD2BDBAEE269ACUL
        ADD_OWNED_EXPLOSION = &H172AA1B624FA1013UL
        APPLY_DAMAGE_TO_PED = &H697157CED63F18D4UL
        APPLY_PED_DAMAGE_PACK = &H46DF918788CB093FUL
        ATTACH_ENTITY_TO_ENTITY = &H6B9BBD38AB0796DFUL
        ATTACH_ENTITY_TO_ENTITY_PHYSICALLY = &HC3675780C92F90F9UL
        CLEAR_ENTITY_LAST_DAMAGE_ENTITY = &HA72CD9CA74A5ECBAUL
        CLEAR_PED_PROP = &H0943E5B8E078E76EUL
        CREATE_PED_INSIDE_VEHICLE = &H7DD959874C1FD534UL
        DELETE_ALL_TRAINS = &H736A718577F39C7DUL
        DISABLE_CONTROL_ACTION = &HFE99B66D079CF6BCUL
        DISPLAY_ONSCREEN_KEYBOARD = &H00DC833F2568DBF6UL
        DOES_CAM_EXIST = &HA7A932170592B50EUL
        DOES_ENTITY_EXIST = &H7239B21A38F536BAUL
        DRAW_LINE = &H6B7256074AE34680UL
        DRAW_RECT = &H3A618A217E5154F0UL
        ENABLE_CONTROL_ACTION = &H351220255D64C155UL
        GET_AMMO_IN_PED_WEAPON = &H015A522136D7F951UL
        GET_ENTITY_ANIM_CURRENT_TIME = &H346D81500D088F42UL
        GET_ENTITY_BONE_INDEX_BY_NAME = &HFB71170B7E76ACBAUL
        GET_ENTITY_HEIGHT_ABOVE_GROUND = &H1DD55701034110E5UL
        GET_FOLLOW_PED_CAM_VIEW_MODE = &H8D4D46230B2C353AUL
        GET_HASH_KEY = &HD24D37CC275948CCUL
        GET_INTERIOR_FROM_ENTITY = &H2107BA504071A6BBUL
        GET_OBJECT_FRAGMENT_DAMAGE_HEALTH = &HB6FBFD079B8D0596UL
        GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS = &H2274BC1C4885E333UL
        GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS = &H1899F328B0E12848UL
        GET_ONSCREEN_KEYBOARD_RESULT = &H8362B09B91893647UL
        GET_PED_BONE_COORDS = &H17C07FC640E86B4EUL
        GET_PED_BONE_INDEX = &H3F428D08BE5AAE31UL
        GET_PED_DRAWABLE_VARIATION = &H67F3780DD425D4FCUL
        GET_PED_PALETTE_VARIATION = &HE3DD5F2A84B42281UL
        GET_PED_PROP_INDEX = &H898CC20EA75BACD8UL
        GET_PED_PROP_TEXTURE_INDEX = &HE131A28626F81AB2UL
        GET_PED_TEXTURE_VARIATION = &H04A355E041E004E6UL
        GET_PED_TYPE = &HFF059E1E4C01E63CUL
        GET_RELATIONSHIP_BETWEEN_GROUPS = &H9E6B70061662AE5CUL
        GET_ROOM_KEY_FROM_ENTITY = &H47C2A06D4F5F424BUL
        GET_SOUND_ID = &H430386FE9BF80B45UL
        GET_WEAPON_OBJECT_FROM_PED = &HCAE1DC9A0E22A16DUL
        GET_WORLD_POSITION_OF_ENTITY_BONE = &H44A8FCB8ED227738UL
        GIVE_WEAPON_TO_PED = &HBF0FD6E56C964FCBUL
        HAS_ANIM_DICT_LOADED = &HD031A9162D01088CUL
        HAS_ENTITY_CLEAR_LOS_TO_ENTITY = &HFCDFF7B72D23A1ACUL
        HAS_ENTITY_COLLIDED_WITH_ANYTHING = &H8BAD02F0368D9E14UL
        HAS_MODEL_LOADED = &H98A4EB5D89A0C952UL
        HAS_NAMED_PTFX_ASSET_LOADED = &H8702416E512EC454UL
        HAS_PED_GOT_WEAPON = &H8DECB02F88F428BCUL
        IS_CONTROL_PRESSED = &HF3A21BCD95725A4AUL
        IS_DISABLED_CONTROL_PRESSED = &HE2587F8CBBD87B1DUL
        IS_ENTITY_IN_AIR = &H886E37EC497200B6UL
        IS_ENTITY_PLAYING_ANIM = &H1F0B79228E461EC9UL
        IS_EXPLOSION_IN_SPHERE = &HAB0F816885B0E483UL
        IS_PED_FLEEING = &HBBCCE00B381F8482UL
        IS_PED_IN_VEHICLE = &HA3EE4A07279BB9DBUL
        IS_PED_RAGDOLL = &H47E4E977581C5B55UL
        IS_THIS_MODEL_A_TRAIN = &HAB935175B22E822BUL
        NETWORK_IS_GAME_IN_PROGRESS = &H10FAB35428CCC9D7UL
        PLAY_PAIN = &HBC9AE166038A5CECUL
        PLAY_SOUND_FROM_COORD = &H8D8686B622B88120UL
        PLAY_SOUND_FROM_ENTITY = &HE65F427EB70AB1EDUL
        REMOVE_ALL_PED_WEAPONS = &HF25DF915FA38C5F3UL
        REMOVE_PTFX_ASSET = &H88C6814073DD4A73UL
        REQUEST_ADDITIONAL_COLLISION_AT_COORD = &HC9156DC11411A9EAUL
        REQUEST_ANIM_DICT = &HD3BD40951412FEF6UL
        REQUEST_ANIM_SET = &H6EA47DAE7FAD0EEDUL
        REQUEST_COLLISION_AT_COORD = &H07503F7948F491A7UL
        REQUEST_NAMED_PTFX_ASSET = &HB80D8756B4668AB6UL
        RESET_PED_MOVEMENT_CLIPSET = &HAA74EC0CB0AAEA2CUL
        SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN = &H406137F8EF90EAF5UL
        SET_ENTITY_ANIM_CURRENT_TIME = &H4487C259F0F70977UL
        SET_ENTITY_ANIM_SPEED = &H28D1A16553C51776UL
        SET_ENTITY_COLLISION = &H1A9205C1B9EE827FUL
        SET_ENTITY_DYNAMIC = &H1718DE8E3F2823CAUL
        SET_ENTITY_HEALTH = &H6B76DC1F3AE6E6A3UL
        SET_ENTITY_LOD_DIST = &H5927F96A78577363UL
        SET_ENTITY_MAX_SPEED = &H0E46A3FCBDE2A1B1UL
        SET_ENTITY_NO_COLLISION_ENTITY = &HA53ED5520C07654AUL
        SET_ENTITY_PROOFS = &HFAEE099C6F890BB8UL
        SET_OBJECT_PHYSICS_PARAMS = &HF6DF6E90DE7DF90FUL
        SET_PED_CAN_EVASIVE_DIVE = &H6B7A646C242A7059UL
        SET_PED_CAN_PLAY_AMBIENT_ANIMS = &H6373D1349925A70EUL
        SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS = &H0EB0585D15254740UL
        SET_PED_CAN_RAGDOLL = &HB128377056A54E2AUL
        SET_PED_CAN_RAGDOLL_FROM_PLAYER_IMPACT = &HDF993EE5E90ABA25UL
        SET_PED_COMPONENT_VARIATION = &H262B14F48D29DE80UL
        SET_PED_DIES_INSTANTLY_IN_WATER = &HEEB64139BA29A7CFUL
        SET_PED_DIES_IN_WATER = &H56CEF0AC79073BDEUL
        SET_PED_DIES_WHEN_INJURED = &H5BA7919BED300023UL
        SET_PED_GENERATES_DEAD_BODY_EVENTS = &H7FB17BA2E7DECA5BUL
        SET_PED_INTO_VEHICLE = &HF75B0D629E1C063DUL
        SET_PED_MAX_HEALTH = &HF5F6378C4F3419D3UL
        SET_PED_MOVEMENT_CLIPSET = &HAF8A94EDE7712BEFUL
        SET_PED_PROP_INDEX = &H93376B65A266EB5FUL
        SET_PED_RAGDOLL_ON_COLLISION = &HF0A4F1BBF4FA7497UL
        SET_PED_RELATIONSHIP_GROUP_HASH = &HC80A74AC829DDD92UL
        SET_PED_SUFFERS_CRITICAL_HITS = &HEBD76F2359F190ACUL
        SET_PED_TO_RAGDOLL = &HAE99FB955581844AUL
        SET_PLAYER_CAN_USE_COVER = &HD465A8599DFF6814UL
        SET_PLAYER_MODEL = &H00A1CADD00108836UL
        SET_RANDOM_TRAINS = &H80D9F74197EA47D9UL
        SET_RELATIONSHIP_BETWEEN_GROUPS = &HBF25EB89375A37ADUL
        SET_TEXT_CENTRE = &HC02F4DBFB51D988BUL
        SET_TEXT_COLOUR = &HBE6B23FFA53FB442UL
        SET_TEXT_DROPSHADOW = &H465C84BC39F1C351UL
        SET_TEXT_EDGE = &H441603240D202FA6UL
        SET_TEXT_FONT = &H66E0276CC5F6B9DAUL
        SET_TEXT_SCALE = &H07C837F9A01C34C9UL
        SET_VEHICLE_CAN_BE_VISIBLY_DAMAGED = &H4C7028F78FFD3681UL
        SET_VEHICLE_DAMAGE = &HA1DD317EA8FD4F29UL
        SET_VEHICLE_HAS_STRONG_AXLES = &H92F0CF722BC4202FUL
        SET_VEHICLE_OUT_OF_CONTROL = &HF19D095E42D430CCUL
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = &H867654CBC7606F2CUL
        START_PARTICLE_FX_LOOPED_ON_ENTITY = &H1AE42C1660FD6517UL
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY = &H0D53A3B8DA0809D2UL
        START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE = &H0E7E72961BA18619UL
        STOP_ANIM_TASK = &H97FF36A1D40EA00AUL
        STOP_CURRENT_PLAYING_AMBIENT_SPEECH = &HB8BEC0CA6F0EDB0FUL
        STOP_ENTITY_FIRE = &H7F0DD2EBBB651AFFUL
        STOP_PARTICLE_FX_LOOPED = &H8F75998877616996UL
        STOP_SOUND = &HA3B0C41BA5CC0BB5UL
        TASK_COMBAT_PED = &HF166E48407BAC484UL
        TASK_GO_TO_ENTITY = &H6A071245EB0D1882UL
        TASK_HELI_CHASE = &HAC83B1DB38D0ADA0UL
        TASK_LEAVE_VEHICLE = &HD3DBCE61A490BE02UL
        TASK_PLANE_MISSION = &H23703CD154E83B88UL
        TASK_PLAY_ANIM = &HEA47FE3719165B94UL
        TASK_VEHICLE_CHASE = &H3C08A8E30363B353UL
        UPDATE_ONSCREEN_KEYBOARD = &H0CF2B696BBF945AEUL
        _ADD_TEXT_COMPONENT_STRING = &H6C188BE134E074AAUL
        _DRAW_TEXT = &HCD015E5BB0D96A57UL
        _IS_INPUT_DISABLED = &HA571D46727E2B718UL
        _SET_PTFX_ASSET_NEXT_CALL = &H6C38AF3693A69A91UL
        _SET_TEXT_ENTRY = &H25FBB336DF1804CBUL
        _SET_VEHICLE_ENGINE_POWER_MULTIPLIER = &H93A3996368C94158UL
        _SET_VEHICLE_ENGINE_TORQUE_MULTIPLIER = &HB59E4BD37AE292DBUL
    End Enum

    ''' <summary>
    ''' Each argument keeps the .NET object itself, so an entity, player or camera is passed as a
    ''' reference. The real InputArgument stores an entity's handle number instead.
    ''' </summary>
    Public Class InputArgument
        Friend ReadOnly Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Boolean) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Integer) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Single) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As String) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Entity) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Ped) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Vehicle) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Prop) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Player) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Camera) As InputArgument
            Return New InputArgument(value)
        End Operator
    End Class

    Public Class NativeCall
        Public Property Hash As Hash
        Public Property Args As Object()
    End Class

    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of NativeCall)
        Private Shared ReadOnly Loaded As New HashSet(Of String)
        Private Shared NextId As Integer
        Private Shared KeyboardOpen As Boolean
        Private Shared KeyboardStatus As Integer
        Private Shared KeyboardResult As String
        ' The text drawn during the current frame; EndFrame prints it when it differs from the last printed.
        Private Shared ReadOnly Drawn As New List(Of String)
        Private Shared TextEntry As String
        Private Shared LastScreen As String = ""

        Friend Shared Sub ResetState()
            SyncLock Calls
                Loaded.Clear()
                KeyboardOpen = False
                KeyboardStatus = 0
                Drawn.Clear()
                LastScreen = ""
            End SyncLock
        End Sub

        Friend Shared Sub EndFrame()
            Dim screen As String
            SyncLock Calls
                screen = String.Join(" | ", Drawn)
                Drawn.Clear()
                If screen = LastScreen Then Return
                LastScreen = screen
            End SyncLock
            UI.Print("screen: " & screen)
        End Sub

        ''' <summary>
        ''' Only the natives handled in Invoke have any effect here. Any other hash is only
        ''' recorded, and Call(Of T) then gives the default of T, where the real host runs the
        ''' native in the game and returns its result.
        ''' </summary>
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            Invoke(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Dim r As Object = Invoke(hash, arguments)
            If r Is Nothing Then Return Nothing
            If TypeOf r Is T Then Return DirectCast(r, T)
            Return CType(Convert.ChangeType(r, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

        Private Shared Function Ent(a As Object(), i As Integer) As Entity
            If i >= a.Length Then Return Nothing
            If TypeOf a(i) Is Entity Then Return DirectCast(a(i), Entity)
            If TypeOf a(i) Is Player Then Return DirectCast(a(i), Player).Character
            If TypeOf a(i) Is Integer Then Return World.FindHandle(CInt(a(i)))
            Return Nothing
        End Function

        Private Shared Function F(a As Object(), i As Integer) As Single
            Return If(i < a.Length AndAlso a(i) IsNot Nothing, CSng(a(i)), 0)
        End Function

        Private Shared Function I(a As Object(), n As Integer) As Integer
            Return If(n < a.Length AndAlso a(n) IsNot Nothing, CInt(a(n)), 0)
        End Function

        Private Shared Function B(a As Object(), i As Integer) As Boolean
            Return If(i < a.Length AndAlso a(i) IsNot Nothing, CBool(a(i)), False)
        End Function

        Private Shared Function S(a As Object(), i As Integer) As String
            Return If(i < a.Length, CStr(a(i)), Nothing)
        End Function

        Private Shared Function V(a As Object(), i As Integer) As Vector3
            Return New Vector3(F(a, i), F(a, i + 1), F(a, i + 2))
        End Function

        Private Shared Function Weapon(a As Object(), i As Integer) As WeaponHash
            Return CType(CUInt(CLng(a(i)) And &HFFFFFFFFL), WeaponHash)
        End Function

        Private Shared Function Anim(p As Ped, dict As String, name As String) As AnimState
            Dim st As AnimState = Nothing
            If p IsNot Nothing Then p.Anims.TryGetValue(dict & "/" & name, st)
            Return st
        End Function

        Private Shared Function Invoke(hash As Hash, arguments As InputArgument()) As Object
            If arguments Is Nothing Then arguments = New InputArgument() {}
            Dim a As Object() = arguments.Select(Function(x) If(x Is Nothing, Nothing, x.Value)).ToArray()
            SyncLock Calls
                Calls.Add(New NativeCall With {.Hash = hash, .Args = a})
            End SyncLock
            Dim now As Long = Game.Clock.ElapsedMilliseconds
            Dim e As Entity = Ent(a, 0)
            Dim p As Ped = TryCast(e, Ped)
            Try
                Select Case hash
                    Case Hash.DOES_ENTITY_EXIST : Return Entity.Exists(e)
                    Case Hash.DOES_CAM_EXIST
                        Dim c As Camera = TryCast(a(0), Camera)
                        Return c IsNot Nothing AndAlso Not c.Destroyed
                    Case Hash.SET_ENTITY_HEALTH : e.Health = I(a, 1)
                    Case Hash.SET_PED_MAX_HEALTH : e.MaxHealth = I(a, 1)
                    Case Hash.SET_ENTITY_COLLISION : e.Collision = B(a, 1)
                    Case Hash.SET_OBJECT_PHYSICS_PARAMS : e.Mass = F(a, 1)
                    ' Only the explosion flag, argument 3, is kept. The bullet, fire, collision
                    ' and other proof flags, which the game sets, are ignored here.
                    Case Hash.SET_ENTITY_PROOFS : e.ExplosionProof = B(a, 3)
                    Case Hash.IS_ENTITY_IN_AIR : Return e.IsInAir
                    Case Hash.GET_ENTITY_HEIGHT_ABOVE_GROUND : Return e.Position.Z - World.GroundZ
                    Case Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING : Return e.Collided
                    Case Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS : Return e.GetOffsetInWorldCoords(V(a, 1))
                    Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS : Return e.GetOffsetFromWorldCoords(V(a, 1))
                    ' The bone argument is ignored. A ped's bone is put 1 m above the given
                    ' offset, and any other entity's bone at its origin, rather than at the bone's
                    ' real place as in the game.
                    Case Hash.GET_PED_BONE_COORDS : Return e.GetOffsetInWorldCoords(V(a, 2)) + Vector3.WorldUp * If(p Is Nothing, 0, 1)
                    Case Hash.GET_WORLD_POSITION_OF_ENTITY_BONE : Return e.Position + Vector3.WorldUp * If(p Is Nothing, 0, 1)
                    Case Hash.GET_PED_BONE_INDEX : Return I(a, 1)
                    ' This is fixed at 0 here whatever the entity or name, where the game looks up
                    ' the real bone index, room or interior.
                    Case Hash.GET_ENTITY_BONE_INDEX_BY_NAME, Hash.GET_ROOM_KEY_FROM_ENTITY, Hash.GET_INTERIOR_FROM_ENTITY : Return 0
                    Case Hash.ATTACH_ENTITY_TO_ENTITY : e.AttachTo(Ent(a, 1), I(a, 2), V(a, 3), V(a, 6)) : e.AttachCollision = B(a, 11)
                    Case Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY : e.AttachTo(Ent(a, 1), I(a, 2), V(a, 4), V(a, 10)) : e.AttachCollision = B(a, 16)
                    Case Hash.IS_PED_IN_VEHICLE
                        If a.Length > 1 AndAlso Ent(a, 1) IsNot Nothing Then Return p.CurrentVehicle Is Ent(a, 1)
                        Return p.IsInVehicle()
                    ' This is always true here. In the game a model or effect asset reports loaded
                    ' only once streaming has finished, and line of sight depends on what lies
                    ' between the entities.
                    Case Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, Hash.HAS_MODEL_LOADED, Hash.HAS_NAMED_PTFX_ASSET_LOADED : Return True
                    Case Hash.IS_THIS_MODEL_A_TRAIN : Return New Model(I(a, 0)).IsTrain
                    Case Hash.GET_OBJECT_FRAGMENT_DAMAGE_HEALTH : Return e.Health / CSng(e.MaxHealth)
                    Case Hash.REQUEST_ANIM_DICT : Loaded.Add("DICT:" & S(a, 0))
                    Case Hash.REQUEST_ANIM_SET : Loaded.Add("SET:" & S(a, 0))
                    ' A dictionary counts as loaded as soon as it is requested, with none of the
                    ' game's streaming delay.
                    Case Hash.HAS_ANIM_DICT_LOADED : Return Loaded.Contains("DICT:" & S(a, 0))
                    Case Hash.TASK_PLAY_ANIM
                        ' A duration of 0 or less plays for 2000 ms here, looping if flag bit 1 is
                        ' set, where the game plays the clip's own length. The blend speeds and
                        ' other arguments are ignored.
                        Dim duration As Integer = I(a, 5)
                        p.Anims(S(a, 1) & "/" & S(a, 2)) = New AnimState With {.Start = now, .Duration = If(duration > 0, duration, 2000), .Loop = duration <= 0 AndAlso (I(a, 6) And 1) <> 0}
                    Case Hash.IS_ENTITY_PLAYING_ANIM
                        Dim st As AnimState = Anim(p, S(a, 1), S(a, 2))
                        Return st IsNot Nothing AndAlso Not st.Ended(now)
                    Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                        Dim st As AnimState = Anim(p, S(a, 1), S(a, 2))
                        Return If(st Is Nothing, 0.0F, st.Phase(now))
                    Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                        Dim st As AnimState = Anim(p, S(a, 1), S(a, 2))
                        If st IsNot Nothing Then st.BasePhase = F(a, 3) : st.Start = now
                    Case Hash.SET_ENTITY_ANIM_SPEED
                        Dim st As AnimState = Anim(p, S(a, 1), S(a, 2))
                        If st IsNot Nothing Then st.BasePhase = st.Phase(now) : st.Start = now : st.Speed = F(a, 3)
                    Case Hash.STOP_ANIM_TASK : p.Anims.Remove(S(a, 1) & "/" & S(a, 2))
                    Case Hash.SET_PED_TO_RAGDOLL : p.Ragdoll(System.Math.Max(I(a, 1), I(a, 2)))
                    Case Hash.IS_PED_RAGDOLL : Return p.IsRagdoll
                    Case Hash.SET_PED_CAN_RAGDOLL : p.CanRagdoll = B(a, 1)
                    Case Hash.APPLY_DAMAGE_TO_PED : e.Damage(I(a, 1), Nothing)
                    Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY : e.Damagers.Clear()
                    Case Hash.APPLY_PED_DAMAGE_PACK : UI.Print("ped #" & e.Handle & " damage pack " & S(a, 1))
                    Case Hash.ADD_EXPLOSION : World.AddExplosion(V(a, 0), I(a, 3), F(a, 4), Nothing)
                    Case Hash.ADD_OWNED_EXPLOSION : World.AddExplosion(V(a, 1), I(a, 4), F(a, 5), e)
                    Case Hash.IS_EXPLOSION_IN_SPHERE
                        Dim t As Integer = I(a, 0), c As Vector3 = V(a, 1), r As Single = F(a, 4)
                        SyncLock World.Gate
                            ' Any explosion from the last 1000 ms of game time counts, with -1
                            ' matching every type, rather than only the explosions the game still
                            ' has going.
                            Return World.Explosions.Any(Function(x) (t = -1 OrElse x.Type = t) AndAlso Game.GameTime - x.Time <= 1000 AndAlso x.Position.DistanceTo(c) <= r)
                        End SyncLock
                    Case Hash.DISPLAY_ONSCREEN_KEYBOARD : KeyboardOpen = True : KeyboardStatus = 0
                    Case Hash.UPDATE_ONSCREEN_KEYBOARD
                        ' The keyboard is answered on the first update after it opens. The game
                        ' keeps returning 0 while the player is still typing.
                        If KeyboardOpen Then
                            ' Cancelled, or no answer given before the item: closed unanswered, as Escape would.
                            KeyboardOpen = False : KeyboardStatus = 2
                            If Game.KeyboardCancelled Then
                                Game.KeyboardCancelled = False
                            ElseIf Game.KeyboardText IsNot Nothing Then
                                KeyboardStatus = 1 : KeyboardResult = Game.KeyboardText : Game.KeyboardText = Nothing
                            End If
                        End If
                        Return KeyboardStatus
                    Case Hash.GET_ONSCREEN_KEYBOARD_RESULT : Return KeyboardResult
                    Case Hash.IS_CONTROL_PRESSED, Hash.IS_DISABLED_CONTROL_PRESSED : Return Game.ControlPressed(I(a, 1))
                    Case Hash._IS_INPUT_DISABLED : Return Not Game.UsingPad
                    Case Hash.GET_HASH_KEY : Return Model.Joaat(S(a, 0))
                    Case Hash.SET_PLAYER_MODEL
                        Dim pp As Ped = Game.Player.Character
                        pp._model = New Model(I(a, 1))
                        Model.Learn(pp._model.Hash, ModelKind.Ped)
                        pp.Variations.Clear() : pp.PedProps.Clear() : pp.Weapons.RemoveAll()
                        UI.Print("player model set to " & pp._model.ToString())
                    Case Hash.SET_RELATIONSHIP_BETWEEN_GROUPS
                        SyncLock World.Gate
                            World.Relations(I(a, 1) & ":" & I(a, 2)) = I(a, 0)
                        End SyncLock
                    Case Hash.GET_RELATIONSHIP_BETWEEN_GROUPS
                        Dim r As Integer = 3
                        SyncLock World.Gate
                            World.Relations.TryGetValue(I(a, 0) & ":" & I(a, 1), r)
                        End SyncLock
                        Return r
                    Case Hash.SET_PED_RELATIONSHIP_GROUP_HASH : p.RelationshipGroup = I(a, 1)
                    Case Hash.GET_PED_TYPE : Return Model.Info(p.Model.Hash).PedType
                    Case Hash.GIVE_WEAPON_TO_PED : p.Weapons.Give(Weapon(a, 1), I(a, 2), B(a, 4), True)
                    Case Hash.REMOVE_ALL_PED_WEAPONS : p.Weapons.RemoveAll()
                    Case Hash.HAS_PED_GOT_WEAPON : Return p.Weapons.HasWeapon(Weapon(a, 1))
                    Case Hash.GET_AMMO_IN_PED_WEAPON
                        Dim w As Weapon = p.Weapons.Find(Weapon(a, 1))
                        Return If(w Is Nothing, 0, w.Ammo)
                    Case Hash.GET_PED_DRAWABLE_VARIATION, Hash.GET_PED_TEXTURE_VARIATION, Hash.GET_PED_PALETTE_VARIATION
                        Dim v As Integer() = Nothing
                        If Not p.Variations.TryGetValue(I(a, 1), v) Then Return 0
                        Return v(If(hash = Hash.GET_PED_DRAWABLE_VARIATION, 0, If(hash = Hash.GET_PED_TEXTURE_VARIATION, 1, 2)))
                    Case Hash.SET_PED_COMPONENT_VARIATION : p.Variations(I(a, 1)) = {I(a, 2), I(a, 3), I(a, 4)}
                    Case Hash.GET_PED_PROP_INDEX, Hash.GET_PED_PROP_TEXTURE_INDEX
                        Dim v As Integer() = Nothing
                        If Not p.PedProps.TryGetValue(I(a, 1), v) Then Return -1
                        Return v(If(hash = Hash.GET_PED_PROP_INDEX, 0, 1))
                    Case Hash.SET_PED_PROP_INDEX : p.PedProps(I(a, 1)) = {I(a, 2), I(a, 3)}
                    Case Hash.CLEAR_PED_PROP : p.PedProps.Remove(I(a, 1))
                    Case Hash.CREATE_PED_INSIDE_VEHICLE
                        Dim np As Ped = World.CreatePed(New Model(I(a, 2)), e.Position)
                        np.EnterVehicle(DirectCast(e, Vehicle), I(a, 3))
                        Return np
                    Case Hash.SET_PED_INTO_VEHICLE : p.EnterVehicle(TryCast(Ent(a, 1), Vehicle), I(a, 2))
                    Case Hash.TASK_LEAVE_VEHICLE : p.LeaveVehicle()
                    Case Hash.GET_SOUND_ID, Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY
                        SyncLock Calls
                            NextId += 1
                            Return NextId
                        End SyncLock
                    Case Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE : Return True
                    Case Hash.ADD_DECAL : UI.Print("decal type " & I(a, 0) & " at " & V(a, 1).ToString())
                    Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                        UI.Print("bullet from " & V(a, 0).ToString() & " to " & V(a, 3).ToString())
                        ' The bullet hurts the first entity it enters on its way, on behalf of its owner.
                        Dim hit As Entity = World.RaycastCapsule(V(a, 0), V(a, 3), 0.3F, IntersectOptions.Everything, Ent(a, 9), True).HitEntity
                        If hit IsNot Nothing Then hit.Damage(I(a, 6), Ent(a, 9))
                    ' This is a fixed view mode of 1 whatever the camera, where the game returns
                    ' the player's current follow view.
                    Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE : Return 1
                    Case Hash._ADD_TEXT_COMPONENT_STRING : TextEntry = S(a, 0)
                    Case Hash._DRAW_TEXT
                        SyncLock Calls
                            Drawn.Add(TextEntry)
                        End SyncLock
                End Select
            Catch ex As NullReferenceException
            End Try
            Return Nothing
        End Function
    End Class

End Namespace
