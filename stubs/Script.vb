' Stand-in for the game and its script host: the script base class, its settings file and the
' native call, with only the members that QuickSilver.vb calls.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public MustInherit Class Script
        ''' <summary>
        ''' Interval is stored but never read here: the host raises Tick once per tick command,
        ''' whereas in the script host Interval sets the milliseconds between ticks.
        ''' </summary>
        Public Property Interval As Integer
        Public ReadOnly Property Settings As SettingsFile

        Public Event Tick As EventHandler
        Public Event KeyDown As EventHandler(Of KeyEventArgs)
        Public Event KeyUp As EventHandler(Of KeyEventArgs)
        Public Event ConsoleCommand As EventHandler(Of ConsoleEventArgs)
        Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)

        Protected Sub New()
            Settings = New SettingsFile(Path.ChangeExtension(Me.GetType().Assembly.Location, "ini"))
        End Sub

        Public ReadOnly Property Player As GTA.Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>
        ''' Only this thread sleeps: no tick, world change or other script runs during the wait,
        ''' whereas the script host lets the game run on while a script waits.
        ''' </summary>
        Public Sub Wait(ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        ''' <summary>
        ''' A ped counts as existing until Delete, even at zero health; anything else only has to be
        ''' non-Nothing, so a deleted Blip still counts here, unlike the script host, which checks
        ''' the game object.
        ''' </summary>
        Public Function Exists(x As Object) As Boolean
            If TypeOf x Is Ped Then Return Not CType(x, Ped).Deleted
            Return x IsNot Nothing
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKey(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs With {.Key = key})
            RaiseEvent KeyUp(Me, New KeyEventArgs With {.Key = key})
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public Key As Keys
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
    End Class

    ' The settings file: [category] sections of name=value lines.
    Public Class SettingsFile
        Private ReadOnly fileName As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(fileName As String)
            Me.fileName = fileName
            If Not File.Exists(fileName) Then Return
            Dim category As String = ""
            For Each line In File.ReadAllLines(fileName)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(name As String, category As String, Optional def As String = "") As String
            Dim section As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If values.TryGetValue(category, section) AndAlso section.TryGetValue(name, value) Then Return value
            Return def
        End Function

        Public Function GetValueKey(name As String, category As String, def As Keys) As Keys
            Dim key As Keys
            If [Enum].TryParse(GetValueString(name, category), True, key) Then Return key
            Return def
        End Function

        ' A key is stored as its name; of a key's several names (Next, PageDown), the longest.
        Public Sub SetValue(name As String, category As String, value As Object)
            If TypeOf value Is Keys Then value = [Enum].GetNames(GetType(Keys)).Where(Function(key) value.Equals([Enum].Parse(GetType(Keys), key))).OrderByDescending(Function(key) key.Length).First()
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = value.ToString()
        End Sub

        Public Sub Save()
            Using writer As New StreamWriter(fileName)
                For Each section In values
                    writer.WriteLine("[" & section.Key & "]")
                    For Each pair In section.Value
                        writer.WriteLine(pair.Key & "=" & pair.Value)
                    Next
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    ' A native call does nothing here: it is recorded, and printed when the host prints.
    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of String)
        Friend Shared Printing As Boolean

        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            Dim line = name & " " & String.Join(", ", args.Select(AddressOf Text))
            Calls.Add(line)
            If Printing Then Console.WriteLine("native " & line)
        End Sub

        ' A ped is written as its number and a number as a float, as the game takes it.
        Friend Shared Function Text(arg As Object) As String
            If TypeOf arg Is Ped Then Return CType(arg, Ped).Number.ToString()
            If TypeOf arg Is Single OrElse TypeOf arg Is Double Then Return CSng(arg).ToString(CultureInfo.InvariantCulture)
            Return Convert.ToString(arg, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
