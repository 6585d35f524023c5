Imports System.Globalization
Imports GTA
Imports Xunit

Public Class EnemyTests
    ' Places a passer-by dx units east of the enemy.
    Private Function PasserBy(enemy As Ped, dx As Single) As Ped
        ' The passer-by stands at the enemy's Y on the ground; invariant formatting lets the
        ' host's Single.Parse read the numbers back, and Last works because CreatePed appends to
        ' the list.
        Host.Run(String.Format(CultureInfo.InvariantCulture, "ped {0} {1} 0", enemy.Position.X + dx, enemy.Position.Y))
        Return World.GetAllPeds().Last()
    End Function

    ' Starts a new game and spawns the enemy with the spawn key.
    Private Function StartWithEnemy(Optional ini As String = Nothing) As QuickSilver
        Dim script = StartGame(ini)
        Host.Run("key PageDown")
        Return script
    End Function

    Private Function Kicked() As Boolean
        ' Calls was cleared by NewGame, so this sees only damage calls made during the current
        ' test.
        Return Native.Function.Calls.Any(Function(line) line.StartsWith("damage_char"))
    End Function

    <Fact>
    Public Sub SpawnKeyMakesOneArmedEnemy()
        Dim script = StartWithEnemy()
        Dim enemy = script.enemyPed
        Assert.True(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, Creating New enemy, 2000, 1"))
        ' Z is expected to be 0, the stub's ground height.
        Assert.InRange(enemy.Position.DistanceTo(script.Player.Character.Position), 0, 50)
        Assert.Equal(0, enemy.Position.Z)
        Assert.Equal(300, enemy.MaxHealth)
        Assert.EndsWith(": model m_y_cowboy_01", Host.State()(2).Split(","c)(0))
        Assert.EndsWith("health 300, armour 300, ragdoll False, blip colour 3, task fighting ped 1, weapons MP5 300 (held)", Host.State()(2))

        ' A second spawn still leaves two live peds, so the old enemy must be deleted (GetAllPeds
        ' skips deleted peds) and replaced by a new object.
        Host.Run("key PageDown")
        Assert.Equal(2, World.GetAllPeds().Length)
        Host.Run("key PageDown")
        Assert.Equal({script.Player.Character, script.enemyPed}, World.GetAllPeds())
        Assert.NotSame(enemy, script.enemyPed)
    End Sub

    <Fact>
    Public Sub EnemyIsUnarmedWithoutEnemyEnableWeapons()
        StartWithEnemy("[General]" & vbLf & "EnemyEnableWeapons=0")
        Assert.EndsWith("weapons none", Host.State()(2))
    End Sub

    <Fact>
    Public Sub EnemyKicksANearPasserBy()
        Dim script = StartWithEnemy()
        Dim enemy = script.enemyPed
        Dim victim = PasserBy(enemy, 0.5)
        Dim start = victim.Position
        ' Ticking until the victim ragdolls, at most 300 times, keeps the test from fixing the
        ' tick on which the kick lands.
        For i = 1 To 300
            If victim.isRagdoll Then Exit For
            Host.Run("tick")
        Next
        Assert.True(victim.isRagdoll)
        Assert.True(Called("REQUEST_ANIMS melee_player_unarmed"))
        Assert.True(enemy.Animation.isPlaying(New AnimationSet("melee_player_unarmed"), "lowblow_l") OrElse enemy.Animation.isPlaying(New AnimationSet("melee_player_unarmed"), "lowblow_r"))
        ' ApplyForce adds the force to the position, so a shift of 8 along X and 0 along Y means a
        ' push of length 8 pointing straight away from the enemy, which stands to the west.
        Assert.Equal(8, victim.Position.X - start.X, 3)
        Assert.Equal(0, victim.Position.Y - start.Y, 3)
        ' The 3 is the passer-by's number, after player 1 and enemy 2.
        Assert.True(Called("damage_char 3, 9, 0"))
    End Sub

    <Fact>
    Public Sub FarPasserByIsNeverKicked()
        Dim victim = PasserBy(StartWithEnemy().enemyPed, 10)
        Host.Run("tick 300")
        Assert.False(victim.isRagdoll OrElse Kicked())
    End Sub

    <Fact>
    Public Sub LivingEnemyFightsOnAtItsOwnRatesAndGlows()
        Dim script = StartWithEnemy()
        ' The task is cleared first so that the next tick can be seen to put the enemy back to
        ' fighting ped 1, the player.
        script.enemyPed.Task.ClearAllImmediately()
        Host.Run("tick")
        Assert.Contains("task fighting ped 1", Host.State()(2))
        Assert.True(Called("SET_CHAR_ALL_ANIMS_SPEED 2, 1.75") AndAlso Called("Set_Char_Move_Anim_Speed_Multiplier 2, 1.75") AndAlso Called("Set_Char_Climb_Anim_Rate 2, 1.75"))
        Assert.Equal(8, EffectCalls(2))

        ' With super speed (M) and slow motion (R) both on, the expected rate rises from 1.75 to
        ' 5.
        Host.Run("key M")
        Host.Run("key R")
        Host.Run("tick")
        Assert.True(Called("SET_CHAR_ALL_ANIMS_SPEED 2, 5") AndAlso Called("Set_Char_Move_Anim_Speed_Multiplier 2, 5") AndAlso Called("Set_Char_Climb_Anim_Rate 2, 5"))
    End Sub

    <Fact>
    Public Sub DeadEnemyLosesItsBlipAndKicksNoOne()
        Dim script = StartWithEnemy()
        ' Health 0 makes isAlive false, and the passer-by stands 1 unit away, close enough to have
        ' been kicked had the enemy been alive.
        script.enemyPed.Health = 0
        Dim victim = PasserBy(script.enemyPed, 1)
        Host.Run("tick 300")
        Assert.Contains("blip none", Host.State()(2))
        Assert.False(victim.isRagdoll OrElse Kicked())
        Assert.Equal(0, EffectCalls(2))
    End Sub
End Class
