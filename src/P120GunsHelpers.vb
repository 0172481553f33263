' GTA's control indices.
Public Enum controls
    INPUT_ATTACK = 24
    INPUT_CONTEXT = 51
    INPUT_FRONTEND_ACCEPT = 201
    INPUT_FRONTEND_RS = 209
End Enum

Public Enum TExplosionType
    Grenade = 0
End Enum

' The helpers P120Guns and pointInfo call: game calls, the gun camera and 3D sound.
Partial Public Class P120Guns
    ''' <summary>
    ''' Nothing unless the gun camera is on: camTick creates it, deactivateCam destroys it, and
    ''' helper_tick hides the reticle only while it is set.
    ''' </summary>
    Private camAux As Camera = Nothing
    ''' <summary>
    ''' With these defaults camTick puts the camera exactly dist back along the view direction, at
    ''' ent's height.
    ''' </summary>
    Private camZOff As Single = 0
    Private camDistCoef As Single = 1

    Private Class sound3D
        Public output As WaveOutEvent
        Public reader As WaveChannel32
        Public pos As Vector3
        Public bLoop As Boolean
        Public volume As Single
        Public maxDist As Single
    End Class
    ''' <summary>
    ''' play3DSound adds an entry only once playback starts, and update3DSoundPos disposes and
    ''' removes finished non-looping ones.
    ''' </summary>
    Private Shared sounds As New List(Of sound3D)

    Private Shared Function Exists(ent As Entity) As Boolean
        Return Not ent Is Nothing AndAlso ent.Exists()
    End Function

    ' New props are made 200 units below the camera, out of clearObjects' reach of a boat near it.
    Private Shared Function getCreationPos(xRange As Single, yRange As Single) As Vector3
        ' For a draw r from rnd, an axis gets (r*2-1) times its range: r = 0.75 with xRange 10
        ' gives an X offset of 5.
        Return GameplayCamera.Position + New Vector3(CSng(rnd.NextDouble() * 2 - 1) * xRange, CSng(rnd.NextDouble() * 2 - 1) * yRange, -200)
    End Function

    Private Shared Sub clearObjects(model As Model, pos As Vector3, radius As Single, except As Entity)
        ' A prop that shares except's handle is spared, and a delete that throws is skipped so the
        ' rest still go.
        For Each p As Prop In World.GetNearbyProps(pos, radius, model)
            Try
                If except Is Nothing OrElse p.Handle <> except.Handle Then
                    p.Delete()
                End If
            Catch
            End Try
        Next
    End Sub

    ' Pitch (X) and yaw (Z) in degrees along dir.
    Private Shared Function directionToRotation(dir As Vector3, roll As Single) As Vector3
        dir = Vector3.Normalize(dir)
        ' Pitch is the elevation above the horizontal: dir (0,1,1) gives atan2(0.707, 0.707) = 45
        ' degrees.
        Dim pitch As Double = System.Math.Atan2(dir.Z, System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y))
        ' Yaw is measured from +Y and negated, so dir (1,0,0) gives -90, while roll passes through
        ' into Y.
        Return New Vector3(CSng(pitch * 180 / System.Math.PI), roll, CSng(-System.Math.Atan2(dir.X, dir.Y) * 180 / System.Math.PI))
    End Function

    Private Shared Sub addExplosion(pos As Vector3, type As TExplosionType, radius As Single, camShake As Single, audible As Boolean, invisible As Boolean, owner As Ped)
        ' The native takes audible and invisible before camShake, which differs from this method's
        ' parameter order.
        [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, type, radius, audible, invisible, camShake)
    End Sub

    Private Shared Sub fireSingleBullet(startPos As Vector3, endPos As Vector3, owner As Ped, damage As Integer, speed As Single, weapon As Integer, audible As Boolean, p7 As Boolean, invisible As Boolean, owned As Boolean)
        ' The owner is sent only when owned is True; otherwise the native gets Nothing.
        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, startPos.X, startPos.Y, startPos.Z, endPos.X, endPos.Y, endPos.Z, damage, p7, weapon, If(owned, owner, Nothing), audible, invisible, speed)
    End Sub

    Private Shared Sub ptfx_triggerOnEntity(ent As Entity, fxName As String, assetName As String, offset As Vector3, rot As Vector3, scale As Single)
        ' Both asset calls come before the effect on every trigger, because the next-call setting
        ' covers only the following particle call.
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, assetName)
        [Function].Call(Hash._SET_PTFX_ASSET_NEXT_CALL, assetName)
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, scale, False, False, False)
    End Sub

    Private Shared Sub shakePlayerCam(type As Integer, amplitude As Single)
        GameplayCamera.Shake(type, amplitude)
    End Sub

    ''' <summary>
    ''' Asking the game rather than testing the .NET type keeps the answer independent of ent's
    ''' wrapper class.
    ''' </summary>
    Private Shared Function isPed(ent As Entity) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_PED, ent)
    End Function
    Private Shared Function isObject(ent As Entity) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_AN_OBJECT, ent)
    End Function
    Private Shared Function isVehicle(ent As Entity) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_A_VEHICLE, ent)
    End Function

    ' pos is an offset from ent when ent exists.
    Private Shared Sub draw3dText(text As String, pos As Vector3, ent As Entity, col As Color, centre As Boolean, outline As Boolean, scale As Single, font As Integer)
        ' With ent Nothing or gone, pos is used as a world position.
        If Exists(ent) Then
            pos = ent.GetOffsetInWorldCoords(pos)
        End If
        If col.IsEmpty Then
            col = Color.White
        End If
        Dim t As New UIText(text, UI.WorldToScreen(pos), scale, col, font, centre)
        t.Outline = outline
        t.Draw()
    End Sub

    Private Shared Sub setPedToRagdoll(ped As Ped, minTime As Integer, maxTime As Integer, type As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        [Function].Call(Hash.SET_PED_TO_RAGDOLL, ped, minTime, maxTime, type, b1, b2, b3)
    End Sub

    Private Shared Sub damagePed(ped As Ped, amount As Integer, armorFirst As Boolean)
        [Function].Call(Hash.APPLY_DAMAGE_TO_PED, ped, amount, armorFirst)
    End Sub

    Private Shared Function _iskeyPressed(key As Keys) As Boolean
        Return Game.IsKeyPressed(key)
    End Function

    Private Shared Function charReady() As Boolean
        Return Exists(Game.Player.Character)
    End Function

    Private Shared Function usingController() As Boolean
        Return Not [Function].Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function

    Private Shared Function control_showMenuPressed() As Boolean
        Return isButtonJustPressed(controls.INPUT_FRONTEND_RS, False)
    End Function

    Private Shared Function control_selectMenuItemPressed() As Boolean
        Return isButtonJustPressed(controls.INPUT_FRONTEND_ACCEPT, False)
    End Function

    Private Shared Sub toggleControl(control As controls, enable As Boolean)
        ' DISABLE_CONTROL_ACTION lasts only for the frame it is called in, so a control that must
        ' stay off has to be disabled again every tick.
        [Function].Call(If(enable, Hash.ENABLE_CONTROL_ACTION, Hash.DISABLE_CONTROL_ACTION), 0, control, True)
    End Sub

    ' The disabled-control variants still see a control the script disabled.
    Private Shared Function isButtonPressed(control As controls) As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, control)
    End Function

    Private Shared Function isButtonJustPressed(control As controls, enabledOnly As Boolean) As Boolean
        ' With enabledOnly True, presses of a control disabled this frame are missed; with False
        ' they are seen either way, and the menu checks rely on that.
        Return [Function].Call(Of Boolean)(If(enabledOnly, Hash.IS_CONTROL_JUST_PRESSED, Hash.IS_DISABLED_CONTROL_JUST_PRESSED), 0, control)
    End Function

    ' The game's reticle is hidden under the gun camera's.
    Private Sub helper_tick()
        If Not camAux Is Nothing Then
            ' The hiding lasts one frame, so this must run every tick while camAux is set.
            [Function].Call(Hash.HIDE_HUD_COMPONENT_THIS_FRAME, 14)
        End If
    End Sub

    ' The gun camera looks where the gameplay camera does, from dist * camDistCoef behind ent, camZOff up.
    Private Sub camTick(ent As Entity, dist As Single)
        ' Only the first call creates the camera and switches rendering to it; later calls just
        ' move it.
        If camAux Is Nothing Then
            camAux = World.CreateCamera(ent.Position, GameplayCamera.Rotation, 50)
            World.RenderingCamera = camAux
        End If
        camAux.Rotation = GameplayCamera.Rotation
        ' For example, dist 10 with the defaults and the gameplay camera facing +Y puts the camera
        ' at ent's position minus (0,10,0).
        camAux.Position = ent.Position - GameplayCamera.Direction * (dist * camDistCoef) + Vector3.WorldUp * camZOff
    End Sub

    Private Sub deactivateCam()
        World.RenderingCamera = Nothing
        If Not camAux Is Nothing Then
            camAux.Destroy()
        End If
        camAux = Nothing
    End Sub

    Private Shared Function Convert3dTo2d(pos As Vector3) As Vector2
        Dim p As Point = UI.WorldToScreen(pos)
        ' With UI.WIDTH 1280 and UI.HEIGHT 720, pixel (640, 180) becomes the fraction (0.5, 0.25).
        Return New Vector2(p.X / UI.WIDTH, p.Y / UI.HEIGHT)
    End Function

    ' Full at the sound, zero from maxDist on.
    Private Shared Function soundVolume(s As sound3D) As Single
        ' Volume 0.8, maxDist 50 and the camera 20 away give 0.8 * (1 - 20/50) = 0.48; at 60 away
        ' the clamp gives 0.
        Return s.volume * System.Math.Max(0, 1 - GameplayCamera.Position.DistanceTo(s.pos) / s.maxDist)
    End Function

    Private Shared Sub play3DSound(file As String, pos As Vector3, bLoop As Boolean, volume As Single, maxDist As Single)
        Dim s As New sound3D With {.pos = pos, .bLoop = bLoop, .volume = volume, .maxDist = maxDist}
        Dim vol As Single = soundVolume(s)
        Try
            ' A failure to open, decode or start the file drops the sound, and it joins sounds
            ' only after Play returns.
            s.reader = New WaveChannel32(New Mp3FileReaderBase(file, Function(wf) New AcmMp3FrameDecompressor(wf))) With {.Volume = vol}
            s.output = New WaveOutEvent()
            s.output.Init(s.reader)
            s.output.Play()
            sounds.Add(s)
        Catch
        End Try
    End Sub

    Private Shared Sub update3DSoundPos()
        ' Walking backwards keeps RemoveAt from shifting entries not yet visited.
        For i As Integer = sounds.Count - 1 To 0 Step -1
            Dim s As sound3D = sounds(i)
            Try
                ' A stopped looping sound is rewound and replayed here, so loops restart only as
                ' often as this runs.
                If s.output.PlaybackState = PlaybackState.Stopped Then
                    If Not s.bLoop Then
                        s.output.Dispose()
                        s.reader.Dispose()
                        sounds.RemoveAt(i)
                        Continue For
                    End If
                    s.reader.Position = 0
                    s.output.Play()
                End If
                ' The volume is rescaled on every call from the current camera distance, and an
                ' exception for one sound is swallowed so the others still update.
                s.reader.Volume = soundVolume(s)
            Catch
            End Try
        Next
    End Sub
End Class
