' Stand-in for the game's script host: creates P120Guns in the game folder (this program's folder,
' which holds scripts\P120\), ticks it every Interval ms and feeds it the keys, controls and world
' changes of the commands in README.md, one a line on standard input.
Public Module Host
    Public script As Script

    Public Sub start()
        IO.Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        StandIn.reset()
        script = New P120Guns()
    End Sub

    Sub Main()
        start()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Try
                Console.Write(run(line))
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
            line = Console.ReadLine()
        End While
    End Sub

    ' Carries out one command and returns what it prints.
    Public Function run(line As String) As String
        Dim w() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim n() As Single = w.Skip(1).Select(Function(s) CSng(Val(s))).ToArray()
        If w.Length = 0 Then
            Return ""
        End If
        Select Case w(0)
            Case "tick"
                For i As Integer = 1 To CInt(n(0))
                    StandIn.tick(script)
                    ' This host sleeps Interval ms after each tick, unlike the game's host, which
                    ' runs Tick from its frame loop once Interval has passed.
                    Threading.Thread.Sleep(script.Interval)
                Next
            Case "key"
                StandIn.keyDown(script, [Enum].Parse(GetType(Keys), w(1)))
            Case "hold", "free"
                Dim c As controls, k As Keys, held As Boolean = w(0) = "hold"
                If [Enum].TryParse(w(1), c) Then
                    If held Then StandIn.controls(c) = 0 Else StandIn.controls.Remove(c)
                ElseIf [Enum].TryParse(w(1), k) Then
                    If held Then StandIn.keys.Add(k) Else StandIn.keys.Remove(k)
                End If
            Case "goto"
                Game.Player.Character.Position = New Vector3(n(0), n(1), n(2))
            Case "look"
                GameplayCamera.Rotation = New Vector3(n(1), 0, n(0))
            Case "add"
                Dim m As New Model(w(2)), pos As New Vector3(n(2), n(3), n(4))
                If w(1) = "ped" Then
                    Dim p As New Ped(m, pos)
                Else
                    Dim v As New Vehicle(m, pos)
                End If
            Case "nomodel"
                StandIn.missing.Add(w(1).ToLowerInvariant())
            Case "die"
                Game.Player.Character.Health = 0
            Case "state"
                Return StandIn.state()
            Case "screen"
                Return String.Concat(StandIn.drawn.Select(Function(d) d & vbLf)) & "subtitle " & StandIn.subtitle & vbLf
            Case "natives"
                Dim called As String = String.Concat(StandIn.natives.Select(Function(d) d & vbLf))
                StandIn.natives.Clear()
                Return called
            Case Else
                Return "unknown command: " & w(0) & vbLf
        End Select
        Return ""
    End Function
End Module
