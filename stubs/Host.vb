' Stand-in for the game and its script host: it loads a script assembly, creates each script in
' it as the game's hook does, and drives them with commands read one a line from standard input.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA

Public NotInheritable Class Host
    Private Shared ReadOnly scripts As New List(Of Script)

    Public Shared Sub Main(args() As String)
        NewGame()
        Native.Function.Printing = True
        Start(Assembly.LoadFrom(args(0)))
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Run(line)
            line = Console.ReadLine()
        End While
    End Sub

    ' A new game: the player alone at 0, 0, 0, nothing held, no script and no native call yet.
    Public Shared Sub NewGame()
        scripts.Clear()
        World.Peds.Clear()
        Game.TimeScale = 1
        Game.HeldKeys.Clear()
        Game.HeldGameKeys.Clear()
        Native.Function.Calls.Clear()
        Game.LocalPlayer = New Player()
    End Sub

    Public Shared Function Start(assembly As Assembly) As List(Of Script)
        For Each type In assembly.GetTypes()
            If type.IsSubclassOf(GetType(Script)) AndAlso Not type.IsAbstract Then scripts.Add(CType(Activator.CreateInstance(type), Script))
        Next
        Return scripts
    End Function

    Public Shared Sub Run(command As String)
        Dim words = command.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Select Case words(0)
            Case "key"
                For Each script In scripts
                    ' Each script gets KeyDown and then KeyUp back to back, with no tick between
                    ' and without the key joining the held set, whereas in the game the two come
                    ' from separate key events.
                    script.RaiseKey(Key(words(1)))
                Next
            Case "hold"
                If words(1) = "game" Then Game.HeldGameKeys.Add(CInt(words(2))) Else Game.HeldKeys.Add(Key(words(1)))
            Case "release"
                If words(1) = "game" Then Game.HeldGameKeys.Remove(CInt(words(2))) Else Game.HeldKeys.Remove(Key(words(1)))
            Case "tick"
                For i = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    For Each script In scripts
                        script.RaiseTick()
                    Next
                Next
            Case "ped"
                Dim xyz = words.Skip(1).Select(Function(word) Single.Parse(word, CultureInfo.InvariantCulture)).ToArray()
                World.CreatePed(New Model("passerby"), New Vector3(xyz(0), xyz(1), xyz(2)))
            Case "state"
                For Each line In State()
                    Console.WriteLine(line)
                Next
            Case Else
                Console.WriteLine("unknown command: " & command)
        End Select
    End Sub

    Private Shared Function Key(name As String) As Keys
        Return CType([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Public Shared Function State() As List(Of String)
        Dim lines As New List(Of String) From {"time scale " & Native.Function.Text(Game.TimeScale)}
        For Each ped In World.GetAllPeds()
            Dim weapons = ped.Weapons.All.Where(Function(weapon) weapon.Ammo > 0).Select(Function(weapon) weapon.Name & " " & weapon.Ammo & If(weapon Is ped.Weapons.Held, " (held)", ""))
            lines.Add("ped " & ped.Number & If(ped Is Game.LocalPlayer.Character, " (player)", "") & ": model " & ped.Model.Name &
                      ", position " & String.Join(", ", {ped.Position.X, ped.Position.Y, ped.Position.Z}.Select(AddressOf Native.Function.Text)) &
                      ", heading " & Native.Function.Text(ped.Heading) & ", health " & ped.Health & ", armour " & ped.Armor &
                      ", ragdoll " & ped.isRagdoll & ", blip " & If(ped.AttachedBlip Is Nothing, "none", "colour " & CInt(ped.AttachedBlip.Color)) &
                      ", task " & If(ped.isIdle, "none", "fighting ped " & ped.Task.Target.Number) &
                      ", weapons " & If(weapons.Any(), String.Join(", ", weapons), "none"))
        Next
        Return lines
    End Function
End Class
