' Stand-in for the game and its script host (API v2), not the game: an in-memory world of
' entities with only the members the script calls. No engine, physics or renderer; StandIn holds
' what the host program feeds in and reads back.
Namespace Math
    Public Structure Vector2
        Public X As Single, Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single, Y As Single, Z As Single
        Public Shared ReadOnly Zero As New Vector3(0, 0, 0), WorldUp As New Vector3(0, 0, 1), WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly WorldNorth As New Vector3(0, 1, 0), WorldEast As New Vector3(1, 0, 0)
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
        Public Function DistanceTo(v As Vector3) As Single
            Return CSng(System.Math.Sqrt(Dot(Me - v, Me - v)))
        End Function
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.DistanceTo(Zero)
            Return If(l = 0, Zero, v * (1 / l))
        End Function
        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return a + b * -1
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.Equals(b)
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a.Equals(b)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##},{1:0.##},{2:0.##}", X, Y, Z)
        End Function
    End Structure
End Namespace

Public Class Script
    Public Property Interval As Integer
    Public Event Tick As EventHandler
    Public Event KeyDown As KeyEventHandler
    Public Shared Sub Wait(ms As Integer)
        ' This stub blocks the whole thread, unlike the game, where Wait yields to the script host
        ' and the game keeps running meanwhile.
        Threading.Thread.Sleep(ms)
    End Sub
    Friend Sub raiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub
    Friend Sub raiseKeyDown(key As Keys)
        RaiseEvent KeyDown(Me, New KeyEventArgs(key))
    End Sub
End Class

Public Structure Model
    Public ReadOnly Name As String
    Public Sub New(name As String)
        Me.Name = name.ToLowerInvariant()
    End Sub
    Public Function Hash() As Integer
        Return Game.GenerateHash(Name)
    End Function
    ' Every model is loaded here.
    Public Sub Request()
    End Sub
End Structure

Public Class Entity
    Private Shared lastHandle As Integer
    Public ReadOnly Handle As Integer, Model As Model
    Public Health As Integer = 1000
    Friend reach As Single = 1, pos As Vector3, rot As Vector3
    Friend parent As Entity, offset As Vector3, offsetRot As Vector3
    Public Sub New(m As Model, p As Vector3)
        lastHandle += 1
        Handle = lastHandle : Model = m : pos = p
        StandIn.entities.Add(Me)
    End Sub
    Public Function Exists() As Boolean
        Return StandIn.entities.Contains(Me)
    End Function
    Public Sub Delete()
        StandIn.entities.Remove(Me)
    End Sub
    Public Property Position As Vector3
        Get
            Return If(parent Is Nothing, pos, parent.GetOffsetInWorldCoords(offset))
        End Get
        Set(value As Vector3)
            pos = value
        End Set
    End Property
    Public Function Rotation() As Vector3
        Return If(parent Is Nothing, rot, parent.Rotation + offsetRot)
    End Function
    Public Property Heading As Single
        Get
            Return Rotation.Z
        End Get
        Set(value As Single)
            rot.Z = value
        End Set
    End Property
    ' Offsets turn with the heading only.
    Private Shared Function turn(v As Vector3, degrees As Single) As Vector3
        Dim h As Double = degrees * System.Math.PI / 180, c As Double = System.Math.Cos(h), s As Double = System.Math.Sin(h)
        Return New Vector3(CSng(v.X * c - v.Y * s), CSng(v.X * s + v.Y * c), v.Z)
    End Function
    Public Function GetOffsetInWorldCoords(o As Vector3) As Vector3
        Return Position + turn(o, Heading)
    End Function
    Public Function GetOffsetFromWorldCoords(w As Vector3) As Vector3
        Return turn(w - Position, -Heading)
    End Function
    ''' <summary>
    ''' The bone is ignored and the offset is taken from e's origin, unlike the game, which attaches
    ''' at that bone.
    ''' </summary>
    Public Sub AttachTo(e As Entity, bone As Integer, o As Vector3, r As Vector3)
        parent = e : offset = o : offsetRot = r
    End Sub
    Public Function IsTouching(e As Entity) As Boolean
        ' This stub compares distance with the summed reach values, unlike the game, which checks
        ' actual contact.
        Return Position.DistanceTo(e.Position) < reach + e.reach
    End Function
    Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
        ' This stub only records the call and nothing moves, unlike the game.
        [Function].Call(Hash.APPLY_FORCE_TO_ENTITY, Me, direction, rotation)
    End Sub
    Public Overrides Function ToString() As String
        Return "#" & Handle
    End Function
End Class

Public Class Ped
    Inherits Entity
    Public IsRagdoll As Boolean
    Friend lastImpact As Vector3
    Public Sub New(m As Model, p As Vector3)
        MyBase.New(m, p)
        Health = 200
    End Sub
    Public Function IsDead() As Boolean
        Return Health <= 0
    End Function
    Public Function IsAlive() As Boolean
        Return Health > 0
    End Function
    ' Each impact is reported once.
    Public Function GetLastWeaponImpactCoords() As Vector3
        GetLastWeaponImpactCoords = lastImpact
        lastImpact = Vector3.Zero
    End Function
End Class

Public Class Vehicle
    Inherits Entity
    Public EngineHealth As Single = 1000, PetrolTankHealth As Single = 1000
    ' A vehicle here is a boat: it reaches across its deck.
    Public Sub New(m As Model, p As Vector3)
        MyBase.New(m, p)
        reach = 30
    End Sub
    Public Sub PlaceOnGround()
        ' This stub sets Z to 0 because it has no terrain, unlike the game, which settles the
        ' vehicle on the ground below.
        pos.Z = 0
    End Sub
End Class

Public Class Prop
    Inherits Entity
    Public Sub New(m As Model, p As Vector3)
        MyBase.New(m, p)
    End Sub
End Class

Public Class Player
    Public Character As Ped
End Class

Public NotInheritable Class Game
    Public Shared ReadOnly Player As New Player
    Public Shared Function IsKeyPressed(key As Keys) As Boolean
        Return StandIn.keys.Contains(key)
    End Function
    Public Shared Function GenerateHash(name As String) As Integer
        ' This stub uses .NET string hashing, unlike the game's GET_HASH_KEY, so its values differ
        ' from the game's model hashes.
        Return name.ToLowerInvariant().GetHashCode()
    End Function
End Class

Public Class Camera
    Public Position As Vector3, Rotation As Vector3
    Public Function Direction() As Vector3
        Dim p As Double = Rotation.X * System.Math.PI / 180, h As Double = Rotation.Z * System.Math.PI / 180
        Return New Vector3(CSng(-System.Math.Sin(h) * System.Math.Cos(p)), CSng(System.Math.Cos(h) * System.Math.Cos(p)), CSng(System.Math.Sin(p)))
    End Function
    ''' <summary>
    ''' This does nothing in the stub, unlike the game, where it destroys the script camera.
    ''' </summary>
    Public Sub Destroy()
    End Sub
End Class

' It stands at the player and looks where the host turns it.
Public NotInheritable Class GameplayCamera
    Public Shared Rotation As Vector3
    Friend Shared Function asCamera() As Camera
        Return New Camera With {.Position = Position, .Rotation = Rotation}
    End Function
    Public Shared Function Position() As Vector3
        Return Game.Player.Character.Position
    End Function
    Public Shared Function Direction() As Vector3
        Return asCamera().Direction
    End Function
    Public Shared Sub Shake(type As Integer, amplitude As Single)
        [Function].Call(Hash.SHAKE_GAMEPLAY_CAM, type, amplitude)
    End Sub
End Class

Public Enum IntersectOptions
    Everything = -1
End Enum

Public Enum MarkerType
    VerticalCylinder = 1
End Enum

Public Structure RaycastResult
    Public ReadOnly HitEntity As Entity
    Friend Sub New(e As Entity)
        HitEntity = e
    End Sub
    Public Function DitHitEntity() As Boolean
        Return HitEntity IsNot Nothing
    End Function
End Structure

Public NotInheritable Class World
    Private Shared cam As Camera
    Public Shared Property RenderingCamera As Camera
        Get
            Return cam
        End Get
        Set(value As Camera)
            cam = value
            [Function].Call(Hash.RENDER_SCRIPT_CAMS, value IsNot Nothing)
        End Set
    End Property
    ''' <summary>
    ''' The fov is ignored here, unlike the game, where it sets the camera's field of view.
    ''' </summary>
    Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
        Return New Camera With {.Position = position, .Rotation = rotation}
    End Function
    Public Shared Function CreateVehicle(m As Model, position As Vector3) As Vehicle
        Return If(StandIn.missing.Contains(m.Name), Nothing, New Vehicle(m, position))
    End Function
    Public Shared Function CreateProp(m As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
        Return If(StandIn.missing.Contains(m.Name), Nothing, New Prop(m, position))
    End Function
    Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
        Return StandIn.entities.Where(Function(e) e.Position.DistanceTo(position) < radius).ToArray()
    End Function
    Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
        Return GetNearbyEntities(position, radius).OfType(Of Vehicle).ToArray()
    End Function
    Public Shared Function GetNearbyProps(position As Vector3, radius As Single, m As Model) As Prop()
        Return GetNearbyEntities(position, radius).OfType(Of Prop).Where(Function(p) p.Model.Name = m.Name).ToArray()
    End Function
    Public Shared Function Raycast(a As Vector3, b As Vector3, options As IntersectOptions, ignore As Entity) As RaycastResult
        Return RaycastCapsule(a, b, 0, options, ignore)
    End Function
    Public Shared Function RaycastCapsule(a As Vector3, b As Vector3, radius As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
        ' The options are ignored and every entity can be hit, unlike the game, where they filter
        ' what the ray tests.
        Return New RaycastResult(StandIn.firstHit(a, b, radius, ignore, Nothing))
    End Function
    Public Shared Sub DrawMarker(type As MarkerType, position As Vector3, direction As Vector3, rotation As Vector3, scale As Vector3, color As Color)
        ' This stub records only the type and position; direction, rotation, scale and color are
        ' ignored.
        StandIn.drawn.Add("marker " & type.ToString() & " " & position.ToString())
    End Sub
    Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
        StandIn.drawn.Add("light " & position.ToString())
    End Sub
End Class

Public NotInheritable Class UI
    Public Const WIDTH As Integer = 1280, HEIGHT As Integer = 720
    Public Shared Sub ShowSubtitle(text As String, Optional duration As Integer = 2500)
        ' The duration is ignored and the subtitle stays until it is replaced, unlike the game,
        ' where it disappears after duration ms.
        StandIn.subtitle = text
    End Sub
    ' Angles from the camera to the point, over a 90 by 50 degree view.
    Public Shared Function WorldToScreen(position As Vector3) As Point
        Dim c As Camera = If(World.RenderingCamera, GameplayCamera.asCamera())
        Dim d As Vector3 = Vector3.Normalize(position - c.Position)
        Dim yaw As Double = (540 - System.Math.Atan2(d.X, d.Y) * 180 / System.Math.PI - c.Rotation.Z) Mod 360 - 180
        Dim pitch As Double = System.Math.Asin(d.Z) * 180 / System.Math.PI - c.Rotation.X
        Return New Point(CInt(WIDTH * (0.5 - yaw / 90)), CInt(HEIGHT * (0.5 - pitch / 50)))
    End Function
End Class

Public Class UIText
    Public Outline As Boolean
    Private ReadOnly text As String
    Public Sub New(caption As String, position As Point, scale As Single, color As Color, font As Integer, centered As Boolean)
        ' Scale, font and centered are ignored and Outline is never read, unlike the game, which
        ' draws the text with them.
        text = "text " & caption & " " & color.Name & " " & position.X & "," & position.Y
    End Sub
    Public Sub Draw()
        StandIn.drawn.Add(text)
    End Sub
End Class

' The stand-in's own state for the host: the world, its input and what was drawn.
Public NotInheritable Class StandIn
    Public Shared ReadOnly entities As New List(Of Entity), missing As New HashSet(Of String), keys As New HashSet(Of Keys)
    ' Held controls and for how many ticks: 0 reads as just pressed.
    Public Shared ReadOnly controls As New Dictionary(Of Integer, Integer)
    Public Shared ReadOnly natives As New List(Of String), drawn As New List(Of String)
    Public Shared subtitle As String = ""

    Public Shared Sub reset()
        entities.Clear() : missing.Clear() : keys.Clear() : controls.Clear() : natives.Clear() : drawn.Clear()
        subtitle = ""
        World.RenderingCamera = Nothing
        GameplayCamera.Rotation = Vector3.Zero
        Game.Player.Character = New Ped(New Model("player_zero"), Vector3.Zero)
    End Sub

    Public Shared Sub tick(script As Script)
        drawn.Clear()
        script.raiseTick()
        For Each c As Integer In controls.Keys.ToList()
            controls(c) += 1
        Next
    End Sub

    Public Shared Sub keyDown(script As Script, key As Keys)
        script.raiseKeyDown(key)
    End Sub

    Public Shared Function state() As String
        Return String.Concat(entities.Select(Function(e) String.Join(" ", e, e.GetType().Name, e.Model.Name, e.Position,
            If(e.parent, "-"), e.Health) & vbLf))
    End Function

    ' The nearest entity but ignore near the segment a-b; at gets the segment's point nearest to it.
    Friend Shared Function firstHit(a As Vector3, b As Vector3, radius As Single, ignore As Entity, ByRef at As Vector3) As Entity
        Dim hit As Entity = Nothing, best As Single = 2, ab As Vector3 = b - a
        For Each e As Entity In entities
            Dim t As Single = System.Math.Max(0, System.Math.Min(1, Vector3.Dot(e.Position - a, ab) / Vector3.Dot(ab, ab)))
            If e IsNot ignore AndAlso t < best AndAlso (a + ab * t).DistanceTo(e.Position) < e.reach + radius Then
                hit = e : best = t : at = a + ab * t
            End If
        Next
        Return hit
    End Function

    ' Natives whose results the script reads; the rest return the type's default.
    Friend Shared Function answer(hash As Hash, a() As Object) As Object
        Select Case hash
            Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
                Return CType(a(0), Entity).GetOffsetFromWorldCoords(New Vector3(a(1), a(2), a(3)))
            Case Hash.IS_ENTITY_A_PED
                Return TypeOf a(0) Is Ped
            Case Hash.IS_ENTITY_A_VEHICLE
                Return TypeOf a(0) Is Vehicle
            Case Hash.IS_ENTITY_AN_OBJECT
                Return TypeOf a(0) Is Prop
            Case Hash._IS_INPUT_DISABLED
                Return controls.Count = 0
            Case Hash.IS_DISABLED_CONTROL_PRESSED
                Return controls.ContainsKey(a(1))
            Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED
                Return controls.ContainsKey(a(1)) AndAlso controls(a(1)) = 0
            Case Hash.SET_PED_TO_RAGDOLL
                CType(a(0), Ped).IsRagdoll = True
            Case Hash.APPLY_DAMAGE_TO_PED
                CType(a(0), Ped).Health -= CInt(a(1))
            Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS
                ' The bullet stops at the first entity on its way, else at its end.
                Dim owner As Ped = TryCast(a(9), Ped), impact As New Vector3(a(3), a(4), a(5))
                firstHit(New Vector3(a(0), a(1), a(2)), impact, 0, owner, impact)
                If owner IsNot Nothing Then owner.lastImpact = impact
            Case Hash.DRAW_SPRITE
                drawn.Add("sprite " & String.Join(" ", a))
        End Select
        Return Nothing
    End Function
End Class

Namespace Native
    Public Enum Hash
        ADD_OWNED_EXPLOSION
        APPLY_DAMAGE_TO_PED
        APPLY_FORCE_TO_ENTITY
        DISABLE_CONTROL_ACTION
        DRAW_SPRITE
        ENABLE_CONTROL_ACTION
        GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
        HAS_WEAPON_ASSET_LOADED
        HIDE_HUD_COMPONENT_THIS_FRAME
        IS_CONTROL_JUST_PRESSED
        IS_DISABLED_CONTROL_JUST_PRESSED
        IS_DISABLED_CONTROL_PRESSED
        IS_ENTITY_A_PED
        IS_ENTITY_A_VEHICLE
        IS_ENTITY_AN_OBJECT
        _IS_INPUT_DISABLED
        RENDER_SCRIPT_CAMS
        REQUEST_NAMED_PTFX_ASSET
        REQUEST_WEAPON_ASSET
        SET_PED_TO_RAGDOLL
        SET_VEHICLE_DAMAGE
        _SET_PTFX_ASSET_NEXT_CALL
        SHAKE_GAMEPLAY_CAM
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY
    End Enum

    ' Records every native called, for the host.
    Public NotInheritable Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray args() As Object)
            [Call](Of Object)(hash, args)
        End Sub
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray args() As Object) As T
            StandIn.natives.Add(hash.ToString() & " " & String.Join(" ", args))
            Return CType(StandIn.answer(hash, args), T)
        End Function
    End Class
End Namespace
