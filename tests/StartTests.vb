Imports System.IO
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Every test starts a new game of the stand-in host and creates the script as the host does.
Public Module Games
    Public ReadOnly IniFile As String = Path.ChangeExtension(GetType(QuickSilver).Assembly.Location, "ini")

    ' Starts the script from the given settings file, or from none.
    Public Function StartGame(Optional ini As String = Nothing) As QuickSilver
        If ini Is Nothing Then File.Delete(IniFile) Else File.WriteAllText(IniFile, ini)
        Host.NewGame()
        Return CType(Host.Start(GetType(QuickSilver).Assembly).Single(), QuickSilver)
    End Function

    Public Function Called(line As String) As Boolean
        Return Native.Function.Calls.Contains(line)
    End Function

    ' How many glow effects were triggered on the ped with this number.
    Public Function EffectCalls(ped As Integer) As Integer
        Return Native.Function.Calls.Where(Function(line) line.StartsWith("TRIGGER_PTFX_ON_PED_BONE qub_merge_yellow, " & ped & ",")).Count()
    End Function
End Module

Public Class StartTests
    <Fact>
    Public Sub FreshStartWritesTheNineDefaults()
        StartGame()
        Assert.Equal({"[Main]", "QuickSilverKey=M", "UseQuickSilverModel=1", "EnemySpawnKey=PageDown",
                      "[General]", "Speed=8", "bTimeScale=R", "bTimeScaleIncrease=E", "bTimeScaleDecrease=Q", "EffectsEnabled=1", "EnemyEnableWeapons=1"},
                     File.ReadAllLines(IniFile))
    End Sub

    <Fact>
    Public Sub UserKeyIsKeptAndEmptySpeedRefilled()
        StartGame("[Main]" & vbLf & "QuickSilverKey=N" & vbLf & "[General]" & vbLf & "Speed=" & vbLf)
        Host.Run("key M")
        Assert.False(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, The Flash!!!, 2000, 1"))
        Host.Run("key N")
        Assert.True(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, The Flash!!!, 2000, 1"))
        Dim lines = File.ReadAllLines(IniFile)
        Assert.Contains("QuickSilverKey=N", lines)
        Assert.Contains("Speed=8", lines)
    End Sub
End Class
