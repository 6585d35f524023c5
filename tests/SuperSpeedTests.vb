Imports GTA
Imports Xunit

''' <summary>
''' The player's character is ped 1 in every fresh game, so native lines starting "name 1," and
''' EffectCalls(1) refer to it.
''' </summary>
Public Class SuperSpeedTests
    <Fact>
    Public Sub QuickSilverKeyTurnsSuperSpeedOnAndOff()
        Dim player = StartGame().Player
        Host.Run("key M")
        Assert.True(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, The Flash!!!, 2000, 1"))
        Assert.True(Called("SET_CHAR_DEFAULT_COMPONENT_VARIATION 1, True"))
        Assert.Equal("m_y_cowboy_01", player.Model.Name)
        Assert.True(player.NeverGetsTired)

        ' A fight task and a slowed time scale are set by hand so the second M can be seen to
        ' clear the task and reset the scale to 1.
        player.Character.Task.FightAgainst(player.Character)
        Game.TimeScale = 0.5F
        Host.Run("key M")
        Assert.True(player.Character.isIdle)
        Assert.True(Called("SET_CHAR_ALL_ANIMS_SPEED 1, 1") AndAlso Called("Set_Char_Move_Anim_Speed_Multiplier 1, 1") AndAlso Called("Set_Char_Climb_Anim_Rate 1, 1"))
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.False(player.NeverGetsTired)
        Assert.True(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, Niko!!!, 2000, 1"))
        Assert.Equal("player", player.Model.Name)
    End Sub

    <Fact>
    Public Sub ModelStaysWithoutUseQuickSilverModel()
        Dim player = StartGame("[Main]" & vbLf & "UseQuickSilverModel=0").Player
        Host.Run("key M")
        Assert.Equal("player", player.Model.Name)
    End Sub

    <Fact>
    Public Sub SprintingPushesThePlayerAlongItsHeading()
        Dim player = StartGame().Player.Character
        player.Heading = 90
        Host.Run("key M")
        ' Only with both game key numbers held is a push expected; the next test holds just 1090
        ' and expects none.
        Host.Run("hold game 1")
        Host.Run("hold game 1090")
        Host.Run("tick")
        ' Heading 90 gives the stub direction (-sin 90°, cos 90°, 0) = (-1, 0, 0), so a push of
        ' the default Speed 8 along the heading lands at X -8, Y 0.
        Assert.Equal(-8, player.Position.X, 3)
        Assert.Equal(0, player.Position.Y, 3)
        ' Called compares exactly, so this lower-case name is a different recorded line from
        ' SET_CHAR_ALL_ANIMS_SPEED.
        Assert.True(Called("set_char_all_anims_speed 1, 1.75"))
        Assert.Equal(8, EffectCalls(1))
    End Sub

    <Fact>
    Public Sub NoPushWithoutSprintAndFasterInMelee()
        Dim player = StartGame().Player.Character
        player.isInMeleeCombat = True
        Host.Run("key M")
        Host.Run("hold game 1090")
        Host.Run("tick")
        Assert.Equal(0, player.Position.DistanceTo(New Vector3()))
        Assert.True(Called("SET_CHAR_ALL_ANIMS_SPEED 1, 2.729"))
    End Sub

    <Fact>
    Public Sub NoEffectsWhenDisabled()
        StartGame("[General]" & vbLf & "EffectsEnabled=0")
        Host.Run("key M")
        Host.Run("hold game 1")
        Host.Run("tick")
        Assert.Equal(0, EffectCalls(1))
    End Sub

    <Fact>
    Public Sub SuperSpeedRefillsHealthAndArmour()
        Dim player = StartGame().Player.Character
        player.Health = 40
        player.Armor = 10
        Host.Run("tick")
        ' Without super speed one tick leaves health and armour alone; after M, one tick raises
        ' both to 100, the player's MaxHealth and MaxArmor defaults.
        Assert.Equal({40, 10}, {player.Health, player.Armor})
        Host.Run("key M")
        Host.Run("tick")
        Assert.Equal({100, 100}, {player.Health, player.Armor})
    End Sub

    <Fact>
    Public Sub SlowMotionFollowsItsKeys()
        StartGame()
        ' R is pressed before super speed is on, so time must stay at 1 and no FlashTime message
        ' may appear.
        Host.Run("key R")
        Host.Run("key M")
        Host.Run("tick")
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.False(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, FlashTime, 2000, 1"))

        Host.Run("key R")
        Host.Run("tick")
        Assert.Equal(0.2, Game.TimeScale, 3)
        Assert.True(Called("PRINT_STRING_WITH_LITERAL_STRING_NOW STRING, FlashTime, 2000, 1"))
        Host.Run("hold E")
        Host.Run("tick 10")
        ' After 10 ticks with E held the scale must be exactly 1, and after 20 with Q exactly 0,
        ' so it is expected to stop at those bounds rather than pass them.
        Assert.Equal(1.0F, Game.TimeScale)

        Host.Run("release E")
        Host.Run("hold Q")
        Host.Run("tick 20")
        Assert.Equal(0.0F, Game.TimeScale)
        Assert.True(Called("SET_CHAR_ALL_ANIMS_SPEED 1, 18.6273"))
        Host.Run("release Q")
        Host.Run("hold E")
        Host.Run("tick 3")
        Assert.Equal(0.2, Game.TimeScale, 3)

        ' A third R turns slow motion off again and the scale returns to 1.
        Host.Run("key R")
        Host.Run("tick")
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub
End Class
