' Drives P120Guns through the host's commands, one test at a time.
Public Class P120GunsTests
    ''' <summary>
    ''' The trailing slash lets every path below be built by plain concatenation onto the base
    ''' directory.
    ''' </summary>
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory & "/"

    ' Each test starts the script afresh, with no saved choices.
    Public Sub New()
        ' File.Delete does nothing when the file is absent, so a clean run and a run after another
        ' test both start from the same empty state.
        IO.File.Delete(folder & "scripts/settings.ini")
        IO.File.Delete(folder & "scripts/P120/config.ini")
        start()
    End Sub

    Private Sub startInFiftyMode()
        ' Writes a saved shoot mode of 1 before starting, so the script loads it as its first
        ' choice instead of coming up in its default mode.
        IO.File.WriteAllText(folder & "scripts/P120/config.ini", "[shootMode]" & vbLf & "general=1" & vbLf)
        start()
    End Sub

    Private Sub requestMenu()
        ' Requests the menu through the settings file, then waits 250 ticks for the script to
        ' notice it; the first test shows the request is blanked afterwards.
        IO.File.WriteAllText(folder & "scripts/settings.ini", "[menu]" & vbLf & "display=P120Guns" & vbLf)
        run("tick 250")
    End Sub

    ''' <summary>
    ''' All keys are queued before a single tick, so the script handles the whole sequence in one
    ''' update.
    ''' </summary>
    Private Sub press(ParamArray keys() As String)
        For Each k As String In keys
            run("key " & k)
        Next
        run("tick 1")
    End Sub

    ' A boat ahead of the player gets its gun; the player walks to its control point and takes it.
    Private Sub manGun()
        ' The boat is 10 units ahead; 210 ticks let the gun be fitted, then the player is moved to
        ' the control point and E is held for two ticks.
        run("add vehicle p120 0 10 0")
        run("tick 210")
        run("goto 1.5 28.7 8.4")
        run("hold INPUT_CONTEXT")
        run("tick 2")
        run("free INPUT_CONTEXT")
    End Sub

    Private Function count(text As String, pattern As String) As Integer
        ' Multiline makes ^ match at each line of the host's output, so patterns can count lines
        ' that begin with a command name.
        Return Regex.Matches(text, pattern, RegexOptions.Multiline).Count
    End Function

    Private Function prop(model As String) As Prop
        ' First throws when no prop has that model, so a missing gun fails the test here.
        Return StandIn.entities.OfType(Of Prop).First(Function(p) p.Model.Name = model)
    End Function

    <Fact>
    Public Sub menuRequestOpensTheMenuOnceAndIsCleared()
        requestMenu()
        Assert.Contains("text P120 Guns v1.0", run("screen"))
        Assert.Contains("display=" & vbLf, IO.File.ReadAllText(folder & "scripts/settings.ini"))
        ' Ctrl+N closes the open menu, and the blanked request does not reopen it during the
        ' following 250 ticks.
        run("hold LControlKey")
        press("N")
        run("tick 250")
        Assert.DoesNotContain("text", run("screen"))
    End Sub

    <Fact>
    Public Sub shootModeAndEnabledAreSavedAndRestored()
        requestMenu()
        ' The sequence leaves the enabled toggle selected and switched off, so the next Enter
        ' turns it back on and the one after turns it off again.
        press("Down", "Enter", "Down", "Down", "Enter")
        ' Disabled, the script equips no boat, but keys still reach the menu.
        run("add vehicle p120 0 10 0")
        run("tick 210")
        Assert.DoesNotContain("p120_gun", run("state"))
        press("Enter")
        Assert.Contains("text > Ativado: True", run("screen"))
        press("Enter")
        ' Restarting reloads the saved files; the menu then shows the .50 style and Ativado False,
        ' which proves both were written.
        start()
        requestMenu()
        Dim screen As String = run("screen")
        Assert.Contains("Modo de tiro: Estilo .50", screen)
        Assert.Contains("Ativado: False", screen)
    End Sub

    <Fact>
    Public Sub optionsMenuReturnsToMainMenuAndCloseCloses()
        requestMenu()
        ' Up from the first item lands on Opções; Back leaves the options with that item still
        ' highlighted.
        press("Up", "Enter")
        Assert.Contains("text > Voltar", run("screen"))
        press("Back")
        Assert.Contains("text > Opções", run("screen"))
        press("Enter", "Enter")
        Assert.Contains("text > Opções", run("screen"))
        ' One step below Opções is the close item.
        press("Down", "Enter")
        Assert.DoesNotContain("text", run("screen"))
    End Sub

    <Fact>
    Public Sub spawnPutsBoatAheadWithPlayerAboardOrReportsMissingModel()
        ' The model is withheld, so the spawn item fails with its error subtitle; after the
        ' restart the same keys succeed.
        run("nomodel p120")
        requestMenu()
        press("Down", "Down", "Enter")
        Assert.Contains("subtitle Erro ao criar o barco...", run("screen"))
        start()
        requestMenu()
        press("Down", "Down", "Enter")
        Dim state As String = run("state")
        Assert.Contains("Vehicle p120 0,50,0", state)
        ' The player is placed at an offset of 4.56, 25.47, 8.5 from the boat at 0, 50, 0.
        Assert.Contains("player_zero 4.56,75.47,8.5", state)
        Assert.Contains("subtitle Barco criado...", run("screen"))
    End Sub

    <Fact>
    Public Sub nearBoatGetsOneGunWhichGoesWithTheBoat()
        run("add vehicle p120 0 10 0")
        run("tick 410")
        Dim boat As Vehicle = StandIn.entities.OfType(Of Vehicle).First()
        Dim state As String = run("state")
        Assert.Equal(2, count(state, "Prop"))
        ' The \S+ skips one field, so each regex counts one attachment: the base is attached to
        ' the boat and the barrel is attached to the base.
        Assert.Equal(1, count(state, "p120_gun_base \S+ " & boat.ToString() & " "))
        Assert.Equal(1, count(state, "p120_gun_barrel \S+ " & prop("p120_gun_base").ToString() & " "))
        boat.Delete()
        run("tick 1")
        ' One tick after the boat goes, neither prop remains.
        Assert.DoesNotContain("Prop", run("state"))
    End Sub

    <Fact>
    Public Sub playerMansAimsAndReleasesTheGun()
        run("add vehicle p120 0 10 0")
        run("tick 210")
        run("goto 1.5 28.7 8.4")
        run("tick 1")
        Dim screen As String = run("screen")
        Assert.Contains("subtitle Pressione E para controlar a arma", screen)
        Assert.Equal(2, count(screen, "^light"))
        run("hold INPUT_CONTEXT")
        run("tick 2")
        run("free INPUT_CONTEXT")
        Assert.Contains("sprite darts dart_reticules", run("screen"))
        Dim barrel As Vector3 = prop("p120_gun_barrel").Position
        run("look 90 -10")
        run("tick 1")
        Assert.NotEqual(barrel, prop("p120_gun_barrel").Position)
        ' E again, or death, gives the gun back and releases its camera once.
        run("natives")
        run("hold INPUT_CONTEXT")
        run("tick 5")
        run("free INPUT_CONTEXT")
        Assert.Equal(1, count(run("natives"), "^RENDER_SCRIPT_CAMS False"))
        run("hold INPUT_CONTEXT")
        run("tick 2")
        run("die")
        run("tick 5")
        Assert.Equal(1, count(run("natives"), "^RENDER_SCRIPT_CAMS False"))
    End Sub

    <Fact>
    Public Sub explosiveRoundsFireOncePerSecondRecoilAndExplodeWhereTheyHit()
        manGun()
        run("natives")
        Dim clock As Stopwatch = Stopwatch.StartNew()
        run("hold INPUT_ATTACK")
        run("tick 20")
        ' The barrel kicks back 0.3 and eases back over many ticks.
        Assert.True(prop("p120_gun_base").GetOffsetFromWorldCoords(prop("p120_gun_barrel").Position).Y < -0.3)
        run("tick 230")
        run("free INPUT_ATTACK")
        Dim natives As String = run("natives")
        Dim shots As MatchCollection = Regex.Matches(natives, "^SHOOT_SINGLE_BULLET_BETWEEN_COORDS \S+ \S+ \S+ (\S+ \S+ \S+)", RegexOptions.Multiline)
        ' At most one shot per second: after 2.4 s the upper bound is 2400 \ 1000 + 1 = 3.
        Assert.InRange(shots.Count, 2, clock.ElapsedMilliseconds \ 1000 + 1)
        ' The end point of the first bullet is reused as the explosion's position.
        Assert.Contains(" " & shots(0).Groups(1).Value & " Grenade 2 ", natives)
    End Sub

    <Fact>
    Public Sub fiftyRoundsRagdollPedsAndDentVehiclesAtTheHitButNeverTheGunsOwnBoat()
        startInFiftyMode()
        manGun()
        Dim cam As Camera = World.RenderingCamera
        ' The car sits 200 units along the aim and 12 up, and the ped stands 2 units further on.
        Dim aim As Vector3 = cam.Position + cam.Direction * 200 + Vector3.WorldUp * 12
        run("add vehicle car " & aim.ToString().Replace(","c, " "c))
        run("add ped target " & (aim + cam.Direction * 2).ToString().Replace(","c, " "c))
        run("natives")
        Dim clock As Stopwatch = Stopwatch.StartNew()
        run("hold INPUT_ATTACK")
        run("tick 200")
        run("free INPUT_ATTACK")
        ' The five skipped fields precede the colour, which turns red while a target is under the
        ' reticle.
        Assert.Matches("dart_reticules( \S+){5} 255 0 0 255", run("screen"))
        Dim natives As String = run("natives")
        Dim shots As Integer = count(natives, "^SHOOT_SINGLE_BULLET")
        ' One shot per 400 ms: after 1.3 s the bound is 1300 \ 400 + 1 = 4.
        Assert.InRange(shots, 3, clock.ElapsedMilliseconds \ 400 + 1)
        Dim target As Ped = StandIn.entities.OfType(Of Ped).Last()
        Assert.True(target.IsRagdoll AndAlso target.Health < 200)
        Dim car As Vehicle = StandIn.entities.OfType(Of Vehicle).Last()
        Assert.Equal(5 * shots, count(natives, "^SET_VEHICLE_DAMAGE"))
        ' Each hit issues five damage calls, takes 100 from the engine and 75 from the tank; three
        ' hits leave 700 and 775.
        Assert.Equal(1000 - 100 * shots, car.EngineHealth)
        Assert.Equal(1000 - 75 * shots, car.PetrolTankHealth)
        ' Turned to its own boat, the gun hits it but never dents it.
        run("look 180 0")
        run("hold INPUT_ATTACK")
        run("tick 100")
        natives = run("natives")
        ' Sparks are still logged at the boat hit, but the zero count shows no vehicle damage
        ' follows.
        Assert.Contains("ent_ray_big_drill_start_sparks " & StandIn.entities(1).ToString(), natives)
        Assert.Equal(0, count(natives, "^SET_VEHICLE_DAMAGE"))
    End Sub
End Class
