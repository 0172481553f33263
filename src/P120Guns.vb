' Fits a two-part deck gun (a base prop and a barrel prop) to each "p120" vehicle found near the
' gameplay camera, and lets the player stand at a marked spot on the vessel, take control, and aim
' and fire it from a follow camera. OnTick drives everything. It keeps the menus running, and when
' the script is enabled, scanForValidTargets builds a pointInfo for each vessel that has no gun
' yet. refreshGunsPos then handles boarding, aiming and firing for the single gun held in aimGun,
' and each pointInfo.tick animates recoil, fires the pending shot and applies impact effects. The
' shared list _allGuns holds the live guns: the pointInfo constructor adds to it and remove takes
' from it. The shared models, weaponHash and shootMode are set in New before any gun can be built.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class P120Guns
    Inherits Script

    ''' <summary>
    ''' Folder holding config.ini and the shoot.mp3 sound played by every gun.
    ''' </summary>
    Private Shared scriptFolder As String = ".\scripts\P120\"
    ''' <summary>
    ''' Loaded from config.ini in New and flipped by toggleScript. When false, OnTick stops right
    ''' after the menu ticks, so no scanning, aiming or gun ticks happen.
    ''' </summary>
    Private Shared bEnabled As Boolean = True

    Private SCRIPT_NAME As String = "P120 Guns"
    Private SCRIPT_VERSION As String = " v1.0"
    Private Const empty As String = ""

    ''' <summary>
    ''' Advanced by waitTime (5) on each enabled tick and reset to 0 once it passes 1000.
    ''' scanForValidTargets runs only when it is a multiple of 500. Trace: the scan runs at 500 and
    ''' 1000, then 1005 wraps to 0, which scans again on the very next tick.
    ''' </summary>
    Private Shared tickCount As Short = 0
    Private Shared controllerInUse As Boolean = False

    ''' <summary>
    ''' 0 is the explosive mode and 1 is the ".50" mode. Shared, so every gun reads the same value.
    ''' Cycled by the menu and saved to config.ini.
    ''' </summary>
    Private Shared shootMode As Short = 0

    ''' <summary>
    ''' One gun per vessel. It holds the props, the current aim, the fire timing and the recoil
    ''' state.
    ''' </summary>
    Private Class pointInfo
        Public p120 As Vehicle = Nothing
        Public gun_base As Prop = Nothing
        Public gun_barrel As Prop = Nothing
        Public user As Ped = Nothing
        ''' <summary>
        ''' Only Z (yaw, relative to the vessel) is ever set. The other components stay zero.
        ''' </summary>
        Private ang_base As Vector3
        ''' <summary>
        ''' Only X (pitch) is ever set. Because the barrel hangs off the base, yaw comes from
        ''' ang_base.
        ''' </summary>
        Private ang_barrel As Vector3
        Private aimPos As Vector3
        Private lastShot As DateTime
        ''' <summary>
        ''' Set to -0.3 by each fired shot and decayed by tick. Trace: it multiplies by 0.99 per
        ''' tick and snaps to 0 below 0.01, which takes about 339 ticks.
        ''' </summary>
        Private recoilOffset As Double = 0
        Private lastShotMFX As DateTime
        ''' <summary>
        ''' shoot only requests a shot by setting this flag. tick fires it, so the bullet, sound and
        ''' effects always come from tick.
        ''' </summary>
        Private doMFX As Boolean = False
        ''' <summary>
        ''' Every failed creation step returns before _allGuns.Add, so only a fully built gun is
        ''' ticked or counted by hasGun.
        ''' </summary>
        Public Sub New(pShip As Vehicle, pSpawnPos As Vector3)
            p120 = pShip

            ' With no usable vehicle passed in, a new vessel is spawned at pSpawnPos and the gun
            ' is built on that.
            If Not Exists(p120) Then
                p120Model.Request()
                p120 = World.CreateVehicle(p120Model, pSpawnPos)
                Wait(10)
            End If
            If Not Exists(p120)
                Return
            End If

            'Create the gun
            gunModel.Request()
            ' The spawn position is only temporary, because attachGun moves the prop onto the
            ' vessel.
            gun_base = World.CreateProp(gunModel, getCreationPos(15.0, 15.0), False, False)
            Wait(10)
            If Not Exists(gun_base)
                Return
            End If

            barrelModel.Request()
            gun_barrel = World.CreateProp(barrelModel, getCreationPos(15.0, 15.0), False, False)
            Wait(10)
            If Not Exists(gun_barrel)
                ' The base is deleted so that a failed barrel leaves no lone base behind.
                gun_base.Delete()
                Return
            End If

            'Clear leftover gun objects from the area
            clearObjects(barrelModel, p120.Position, 50.0, Nothing)
            clearObjects(gunModel, p120.Position, 50.0, Nothing)

            'Attach the gun to the ship
            attachGun()

            _allGuns.Add(Me)
        End Sub
        ''' <summary>
        ''' Deletes both props and also the vessel itself, then unregisters the gun. tick calls it
        ''' when the vessel has vanished, which is safe inside OnTick's backward loop.
        ''' </summary>
        Public Sub remove()
            If Exists(gun_barrel)
                gun_barrel.Delete()
            End If
            If Exists(gun_base)
                gun_base.Delete()
            End If
            If Exists(p120)
                p120.Delete()
            End If
            gun_barrel = Nothing
            gun_base = Nothing
            p120 = Nothing
            _allGuns.Remove(Me)
        End Sub
        ''' <summary>
        ''' Re-attaching is how the gun's pose is updated. aimAt and the recoil decay in tick both
        ''' call this after changing the angles or the offset.
        ''' </summary>
        Private Sub attachGun()
            gun_base.AttachTo(p120, 0, New Vector3(0.06, 36.4, 6.75), ang_base)
            ' The barrel is attached to the base, so it inherits the base yaw and only adds pitch.
            ' recoilOffset shifts it along Y.
            gun_barrel.AttachTo(gun_base, 0, New Vector3(-0.285, -0.199 + recoilOffset, 1.3), ang_barrel)
        End Sub
        ''' <summary>
        ''' Stores the user and target for tick's firing code. The aim direction runs from a point
        ''' 0.28 to the barrel's side toward pos. The world rotation it needs is made relative by
        ''' subtracting the vessel's own yaw and pitch, with fixed trims of -2 on yaw and +5 on
        ''' pitch.
        ''' </summary>
        Public Sub aimAt(pos As Vector3, pUser As Ped)
            user = pUser
            aimPos = pos
            Dim vDist As Vector3 = pos - gun_barrel.GetOffsetInWorldCoords(New Vector3(0.28,0,0))
            Dim aimDir As Vector3 = Vector3.Normalize(vDist)
            Dim rotNeeded As Vector3 = directionToRotation(aimDir, 0.0)
            ang_base.Z = rotNeeded.Z - p120.Rotation.Z - 2
            ang_barrel.X = rotNeeded.X + 5 - p120.Rotation.X
            attachGun
        End Sub
        ''' <summary>
        ''' Rate limit: mode 0 allows one shot per 1000 ms and mode 1 one per 400 ms. Trace in mode
        ''' 0: after a shot at t=0, a call at t=900 returns early and one at t=1001 passes. lastShot
        ''' starts at DateTime's default, so the first call always passes.
        ''' </summary>
        Public Sub shoot()
            Dim shootDelay As Short = 1000
            If shootMode = 1 Then
                shootDelay = 400
            End If

            Dim ts As TimeSpan = Now.Subtract(lastShot)
            If ts.TotalMilliseconds <= shootDelay Then Return

            lastShot = Now

            ' Requests the weapon asset if it is not loaded. The shot itself still goes ahead in
            ' tick.
            If Not [Function].Call(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, weaponHash)
                [Function].Call(Hash.REQUEST_WEAPON_ASSET, weaponHash, 31, 0)
                [Function].Call(Hash.REQUEST_WEAPON_ASSET, weaponHash, 31, 1)
            End If

            doMFX = True
            lastShotMFX = Now
        End Sub
        ''' <summary>
        ''' Runs every script tick for every gun, through the OnTick loop.
        ''' </summary>
        Public Sub tick()
            If Not Exists(p120) Then
                remove()
                Return
            End If

            ' Recoil is re-applied only while it is still decaying, so a gun at rest is not
            ' re-attached here.
            If Not recoilOffset = 0 Then
                recoilOffset *= 0.99
                If System.Math.Abs(recoilOffset) < 0.01 Then
                    recoilOffset = 0
                End If
                attachGun
            End If

            If doMFX Then
                Dim ts As TimeSpan = Now.Subtract(lastShotMFX)
                ' In mode 1 this becomes false on the first tick after shoot, so the shot fires at
                ' once. In mode 0 it stays true until 75 ms have passed, so the shot fires on the
                ' first tick after that.
                doMFX = ts.TotalMilliseconds < 75 AndAlso shootMode = 0

                If Not doMFX Then
                    ' The same muzzle offset that refreshGunsPos uses for the reticle ray.
                    Dim offSet As Vector3 = New Vector3(0.28,2.7,0)
                    Dim barrelPos As Vector3 = gun_barrel.GetOffsetInWorldCoords(offSet)
                    If shootMode = 0 Then
                        addExplosion(barrelPos + Vector3.WorldDown * 50, TExplosionType.Grenade, 0.2, 0.1, False, True, user)
                    End If

                    play3DSound(scriptFolder & "shoot.mp3", gun_barrel.Position, False, 1, 150)
                    ' Starts 2 units above the muzzle, the same origin as the reticle raycast, so
                    ' a red reticle matches what the bullet path meets.
                    fireSingleBullet(barrelPos + Vector3.WorldUp * 2, aimPos, user, 150, 1000, weaponHash, True, True, False, True)

                    ptfx_triggerOnEntity(gun_barrel, "muz_minigun","core", offSet,New Vector3(0,0,90),4)
                    If shootMode = 0 Then
                        ptfx_triggerOnEntity(gun_barrel, "muz_tank","core", offSet,Vector3.Zero,0.5)
                    Else
                        ptfx_triggerOnEntity(gun_barrel, "muz_tank","core", offSet,Vector3.Zero,0.01)
                    End If

                    ' Pushes the barrel back along Y. The decay above then eases it forward again.
                    recoilOffset = -0.300

                    ' Only the player gets camera shake, which is stronger in mode 0. user is
                    ' always set, because shoot is only reached after aimAt.
                    If user.Handle = Game.Player.Character.Handle Then
                        If shootMode = 0 Then
                            shakePlayerCam(2, 0.1)
                        Else
                            shakePlayerCam(2, 0.01)
                        End If
                    End If
                End If
            End If

            ' Checked on every tick, not only right after a shot. A zero vector is treated as "no
            ' impact".
            If Exists(user)
                Dim hitPos As Vector3 = user.GetLastWeaponImpactCoords()
                If Not hitPos = Vector3.Zero Then
                    If shootMode = 0 Then
                        ' Mode 0 turns the impact point into a grenade-type explosion.
                        addExplosion(hitPos, TExplosionType.Grenade, 2, 0.1, True, True, user)
                    Else
                        ' dVec points from the barrel to the hit. The capsule runs 2 units before
                        ' and after the hit point with radius 0.15, and ignores the barrel itself.
                        Dim dVec As Vector3 = Vector3.Normalize(hitPos - gun_barrel.GetOffsetInWorldCoords(Vector3.Zero))
                        Dim raycast As RaycastResult = World.RaycastCapsule(hitPos - dVec * 2.0, hitPos + dVec * 2.0, 0.15, IntersectOptions.Everything, gun_barrel)
                        ' Nearby peds and objects within 5 units are collected. A vehicle only
                        ' gets in through the capsule's hit entity.
                        Dim entList As New List(Of Entity)
                        Dim nearbyEnts() As Entity = World.GetNearbyEntities(hitPos, 5)

                        Dim c As Int32
                        For c = 0 To nearbyEnts.Length - 1
                            Dim ent As Entity = nearbyEnts(c)
                            ' A failing entity is skipped without aborting the scan.
                            Try
                                If Exists(ent) AndAlso (isPed(ent) OrElse isObject(ent)) Then
                                    entList.Add(ent)
                                End If
                            Catch
                            End Try
                        Next
                        If raycast.DitHitEntity Then
                            entList.Add(raycast.HitEntity)
                            If isVehicle(raycast.HitEntity) Then
                                ptfx_triggerOnEntity(raycast.HitEntity, "ent_ray_big_drill_start_sparks", "des_bigjobdrill", raycast.HitEntity.GetOffsetFromWorldCoords(hitPos), Vector3.Zero, 1)
                                draw3dText("x", raycast.HitEntity.GetOffsetFromWorldCoords(hitPos), Nothing, Nothing, True, True, 0.3, 0)
                            End If
                        End If
                        For Each ent As Entity In entList
                            Try
                                ' The gun's own vessel is never pushed or damaged.
                                If ent.Handle = p120.Handle Then
                                    Continue For
                                ElseIf isPed(ent)
                                    setPedToRagdoll(ent, 1000, 1000, 0, True, True, False)
                                    damagePed(ent, 50, 1)
                                    ent.ApplyForce(dVec * 5, Vector3.WorldEast + Vector3.WorldNorth)
                                ElseIf isVehicle(ent)
                                    ent.ApplyForce(dVec * 1, Vector3.WorldEast + Vector3.WorldNorth)

                                    ' Five damage points along a vertical line through the hit:
                                    ' -0.5, -0.25, 0, 0.25 and 0.5. Each is converted to
                                    ' vehicle-local coordinates for SET_VEHICLE_DAMAGE.
                                    For i As Double = -0.5 To 0.5 Step 0.25
                                        Dim p As Vector3 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, ent, hitPos.X, hitPos.Y, hitPos.Z+i)
                                        [Function].Call(Hash.SET_VEHICLE_DAMAGE, ent, p.X, p.Y, p.Z, 200.0, 150.0, 1)
                                    Next

                                    With DirectCast(ent, Vehicle)
                                        .EngineHealth -= 100
                                        .PetrolTankHealth -= 75
                                    End With
                                Else
                                    ent.ApplyForce(dVec * 5, Vector3.WorldEast + Vector3.WorldNorth)
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If
            End If

        End Sub
    End Class
    ''' <summary>
    ''' Registry of all built guns. Entries are added by the pointInfo constructor and removed by
    ''' pointInfo.remove.
    ''' </summary>
    Private Shared _allGuns As New List(Of pointInfo)


    Private infoText As String = empty
    Private infoText_eng As String = empty
    Private Shared rnd As Random

    Public mMenu As TMenu = Nothing
    Public mOptMenu As TMenu = Nothing

    Private settings As CustomIniFile

    ''' <summary>
    ''' Lets menuLoop poll settings.ini at most once per second.
    ''' </summary>
    Private lastRefresh As DateTime = Now
    Private menuKey As Keys = Keys.N
    Private controlKey As Keys = Keys.LControlKey
    Private configIni As CustomIniFile

    Private waitTime As Short = 5
    Private playerControlling As Boolean = True

    Private lastShoot As DateTime
    Private p120ModelStr As String = "p120"
    Private gunCamActive As Boolean = False

    Private Shared weaponHash As Integer
    Private Shared p120Model As Model
    Private Shared gunModel As Model
    Private Shared barrelModel As Model

    ''' <summary>
    ''' The gun the player is operating. Nothing means the player is not on any gun.
    ''' </summary>
    Private aimGun As pointInfo = Nothing

    ''' <summary>
    ''' Once a second, checks whether settings.ini's menu/display entry equals this script's name.
    ''' If it does, the entry is cleared so the request is handled once, and the main menu is
    ''' reopened.
    ''' </summary>
    Private Sub menuLoop()
        If Now.Subtract(lastRefresh).TotalMilliseconds > 1000 Then
            lastRefresh = Now
            If settings.settingsGetString("menu", "display", empty, True) = THelper.getScriptname() Then
                settings.WriteINI("menu", "display", empty)
                If Not mOptMenu Is Nothing Then
                    mOptMenu.closeMenu
                End If
                If Not mMenu Is Nothing Then
                    mMenu.closeMenu
                    mMenu.showMenu()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The models, the weapon hash and shootMode are set here. The pointInfo code depends on them,
    ''' and guns are only created later from OnTick.
    ''' </summary>
    Public Sub New()
        Interval = waitTime
        playerControlling = True
        lastShoot = Now
        rnd = New Random()

        settings = New CustomIniFile(".\scripts\settings.ini")
        configIni = New CustomIniFile(scriptFolder & "config.ini")
        bEnabled = CBool(configIni.settingsGetString("bEnabled", "general", "True", False))
        ' The config value is parsed as a number. The menu only cycles between 0 and 1.
        shootMode = CShort(configIni.settingsGetString("shootMode", "general", "0", False))

        p120Model = New Model(p120ModelStr)
        gunModel = New Model("p120_gun_base")
        barrelModel = New Model("p120_gun_barrel")
        weaponHash = Game.GenerateHash("WEAPON_HEAVYSNIPER")

        mMenu = New TMenu(SCRIPT_NAME & SCRIPT_VERSION)
        mMenu.addItem("close", "Fechar", empty)
        mMenu.addItem("shootMode", "Modo de tiro", getShootModeStr)
        mMenu.addItem("spawn", "Criar barco", empty)
        mMenu.addItem("bEnabled", "Ativado", CStr(bEnabled))
        mMenu.addItem("options", "Opções", empty)
        mOptMenu = New TMenu("Opções")
        mOptMenu.addItem("close", "Voltar", empty)
    End Sub

    Private Sub menuClose()
        mOptMenu.closeMenu()
        mMenu.closeMenu
    End Sub
    ''' <summary>
    ''' The menu key, with the control key held (or alone if controlKey is None), closes both menus.
    ''' Backspace returns from options to the main menu. The main menu gets the key first, and
    ''' options only when the main menu made no selection.
    ''' </summary>
    Private Sub menuKeyIn(key As Keys)
        If key = menuKey Then
            If controlKey = Keys.None OrElse _iskeyPressed(controlKey) Then
                menuClose
                Return
            End If
        End If
        If mMenu.userInputInProgress() OrElse mOptMenu.userInputInProgress() Then
            Return
        End If
        If key = Keys.Back Then
            If mOptMenu.bMenuOn Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
                Return
            End If
        End If
        If mMenu.keyDown(key) = TMenu.menuResult.selectItem Then
            If mMenu.selectedItem.name = "close" Then
                Return
            ElseIf mMenu.selectedItem.name = "shootMode"
                ' Cycles 0 to 1 to 0, refreshes the label and saves the new mode.
                shootMode += 1
                If shootMode > 1 Then
                    shootMode = 0
                End If

                mMenu.selectedItem.value = getShootModeStr
                configIni.WriteINI("shootMode", "general", shootMode)
            ElseIf mMenu.selectedItem.name = "spawn"
                ' The spawn point is 50 units ahead of the camera and 10 above its height. After
                ' placing the vessel on the ground, the player is moved to a fixed deck offset
                ' facing the vessel's heading.
                Dim spawnPos As Vector3 = GameplayCamera.Position + (GameplayCamera.Direction * 50)
                spawnPos.Z = GameplayCamera.Position.Z + 10

                Dim c As Vehicle = World.CreateVehicle(p120Model, spawnPos)
                Script.Wait(10)
                If Exists(c) Then
                    c.PlaceOnGround
                    Script.Wait(100)
                    Game.Player.Character.Position = c.GetOffsetInWorldCoords(New Vector3(4.56, 25.470, 8.50))
                    Game.Player.Character.Heading = c.Heading
                    UI.ShowSubtitle("Barco criado...")
                    mMenu.closeMenu()
                Else
                    UI.ShowSubtitle("Erro ao criar o barco...")
                End If
            ElseIf mMenu.selectedItem.name = "bEnabled"
                toggleScript
                mMenu.selectedItem.value = CStr(bEnabled)
            ElseIf mMenu.selectedItem.name = "options"
                mMenu.closeMenu()
                mOptMenu.showMenu()
            End If
        ElseIf mOptMenu.keyDown(key) = TMenu.menuResult.selectItem
            If mOptMenu.selectedItem.name = "close"
                mOptMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub
    Private Sub menuKeyDown(key As Keys)
        ' A zero key code is ignored. Every other key goes to the menus whether or not the script
        ' is enabled.
        If key = Nothing Then
            Return
        Else
            menuKeyIn(key)
            If Not bEnabled Then
                Return
            End If
        End If
    End Sub
    Private Sub toggleScript()
        bEnabled = Not bEnabled
        configIni.WriteINIBool("bEnabled", "general", bEnabled)
        If Not bEnabled Then
            Return
        End If
    End Sub

    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        menuKeyDown(e.KeyCode)
    End Sub

    ''' <summary>
    ''' Per-tick order: character check, settings poll, controller shortcuts and menu ticks. Then,
    ''' only when enabled, sound and helper upkeep, the throttled scan, player gun control, and
    ''' every gun's tick.
    ''' </summary>
    Private Sub OnTick(sender As Object, e As EventArgs) Handles Me.Tick
        If Not charReady() Then
            Return
        End If
        menuLoop()

        controllerInUse = usingController()
        If controllerInUse Then
            If control_showMenuPressed() Then
                menuClose()
            ElseIf control_selectMenuItemPressed() Then
                menuKeyDown(Keys.Enter)
            End If
        End If

        mMenu.menuTick()
        mOptMenu.menuTick()

        If Not bEnabled Then
            Return
        End If

        update3DSoundPos
        helper_tick()

        tickCount += waitTime
        If tickCount > 1000 Then
            tickCount = 0
        End If

        scanForValidTargets
        refreshGunsPos

        ' Backward loop, because a gun's tick may call remove, which takes it out of _allGuns.
        For i As Short = _allGuns.Count - 1 To 0 Step -1
            _allGuns(i).tick
        Next

    End Sub

    ''' <summary>
    ''' Two states. With no aimGun, it draws the boarding spot on touched vessels and waits for the
    ''' context control. With an aimGun, it drives the camera, the reticle, aiming, firing and
    ''' leaving.
    ''' </summary>
    Private Sub refreshGunsPos()
        If aimGun Is Nothing Then
            ' The gun camera is released only once.
            If gunCamActive Then
                gunCamActive = False
                deactivateCam
            End If
            If Not Game.Player.Character.IsAlive OrElse Game.Player.Character.IsRagdoll Then
                Return
            End If

            Dim targetPoint As pointInfo = Nothing
            For Each point In _allGuns
                Try
                    ' Only vessels that the player is in contact with are considered.
                    If Not point.p120.IsTouching(Game.Player.Character) AndAlso
                            Not Game.Player.Character.IsTouching(point.p120) Then
                        Continue For
                    End If

                    Dim barrelPos = point.p120.GetOffsetInWorldCoords(New Vector3(1.5, 18.7, 8.4))
                    ' The control spot is a fixed offset on the vessel. Within 1 unit of it,
                    ' pressing the context control takes over that gun. Otherwise a hint is shown.
                    If Game.Player.Character.Position.DistanceTo(barrelPos) < 1 Then
                        If isButtonJustPressed(controls.INPUT_CONTEXT, False) Then
                            aimGun = point
                            Exit For
                        Else
                            UI.ShowSubtitle("Pressione E para controlar a arma", 50)
                        End If
                    End If

                    ' The marker is drawn 0.3 below the spot, and both lights 0.15 above the
                    ' marker.
                    barrelPos += Vector3.WorldDown * 0.3
                    World.DrawMarker(MarkerType.VerticalCylinder, barrelPos, Vector3.Zero, Vector3.Zero, New Vector3(1, 1, 1), Color.FromArgb(255, 255, 15, 0))
                    barrelPos += Vector3.WorldUp * 0.15
                    World.DrawLightWithRange(barrelPos, Color.FromArgb(255, 255, 15, 0), 2, 1)
                    World.DrawLightWithRange(barrelPos, Color.FromArgb(255, 255, 15, 0), 1, 5)
                Catch
                End Try
            Next
        Else
            camZOff = 2
            camDistCoef = 1.75
            camTick(aimGun.gun_base, 1)
            gunCamActive = True

            Dim fColor As Color = Color.White
            ' The aim target is 200 units along the camera direction, raised by 12.
            Dim tPos As Vector3 = camAux.Position + camAux.Direction * 200 + Vector3.WorldUp * 12
            Dim offSet As Vector3 = New Vector3(0.28,2.7,0)
            Dim checkPos As Vector3 = aimGun.gun_barrel.GetOffsetInWorldCoords(offSet)
            ' The reticle turns red when the ray from the shot origin to the target hits an
            ' entity.
            Dim ray As RaycastResult = World.Raycast(checkPos+Vector3.WorldUp*2, tPos, IntersectOptions.Everything, aimGun.gun_barrel)
            If ray.DitHitEntity
                fColor = Color.Red
            End If

            Dim pos2d As Vector2 = Convert3dTo2d(tPos)
            [Function].Call(Hash.DRAW_SPRITE, "darts", "dart_reticules", pos2d.X, pos2d.Y, 0.02, 0.035, 0, fColor.R, fColor.G, fColor.B, fColor.A)

            aimGun.aimAt(tPos, Game.Player.Character)

            ' Both controls are disabled for the player's ped while on the gun. Input is still
            ' read here to fire and to leave.
            toggleControl(controls.INPUT_ATTACK, False)
            toggleControl(controls.INPUT_CONTEXT, False)
            If isButtonPressed(controls.INPUT_ATTACK) Then
                aimGun.shoot()
            End If
            ' Pressing context again or dying drops the gun. The next call then releases the
            ' camera.
            If isButtonJustPressed(controls.INPUT_CONTEXT, False) OrElse Game.Player.Character.IsDead
                aimGun = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds p120 vehicles within 100 units of the gameplay camera that have no gun yet and builds
    ''' one for each, only on the ticks allowed by tickCount.
    ''' </summary>
    Private Sub scanForValidTargets()
        If Not tickCount Mod 500 = 0 Then
            Return
        End If

        Dim nearbyVehicles() As Vehicle = World.GetNearbyVehicles(GameplayCamera.Position, 100)
        For Each veh As Vehicle In nearbyVehicles
            Try
                If Not (Exists(veh) AndAlso veh.Model.Hash = p120Model.Hash) Then
                    Continue For
                End If

                If hasGun(veh) Then
                    Continue For
                End If

                ' The constructor adds the gun to _allGuns itself, so nothing more is needed here.
                Dim nV As New pointInfo(veh, veh.Position)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Matches by vehicle handle. An entry whose vessel no longer exists never matches.
    ''' </summary>
    Private Shared Function hasGun(veh As Vehicle) As Boolean
        For Each g In _allGuns
            Try
                If Not (Exists(g.p120) AndAlso g.p120.Handle = veh.Handle) Then
                    Continue For
                End If

                Return True
            Catch
            End Try
        Next

        Return False
    End Function

    ''' <summary>
    ''' Label shown in the menu for the current shootMode. Any value other than 0 reads as the ".50"
    ''' mode.
    ''' </summary>
    Private Shared Function getShootModeStr() As String
        If shootMode = 0
            Return "Explosivo"
        End If

        Return "Estilo .50"
    End Function
End Class
