' Runs a game script that toggles a super-speed mode for the player, a slow-motion mode for world
' time, and a single hostile ped that hunts the player. The constructor fills any missing settings
' with defaults, saves them, and then loads the keys and flags into fields. keyDown only flips the
' flags QuickSilverOn, QuickSilverEnemy and TimeScaleOn, swaps the player model, and spawns the
' enemy through EnemyEvent. The two Tick handlers, general_tick and Enemy_Tick, read those flags
' on every tick to apply forces, animation speeds, world time scale and particle effects.
' TimeScale and TimeScaleZero are written in general_tick and read in Enemy_Tick, and Speed scales
' both the player's push and the enemy's blows.
Imports GTA
Imports GTA.Native
Imports System.IO
Imports System.Windows.Forms

Public Class QuickSilver
    Inherits Script


    ''' <summary>
    ''' Toggled by QuickSilverKey; gates the player branch of general_tick and whether the
    ''' slow-motion key is accepted.
    ''' </summary>
    Public QuickSilverOn As Boolean = False
    ''' <summary>
    ''' Toggled by EnemySpawnKey. A spawn happens only on the press that turns it on, and Enemy_Tick
    ''' drives the enemy only while it is set.
    ''' </summary>
    Public QuickSilverEnemy As Boolean = False
    Dim EffectsEnabled As Boolean = False
    ''' <summary>
    ''' Loaded from settings; when False, EnemyEvent strips every weapon from the spawned enemy
    ''' instead of arming it.
    ''' </summary>
    Private EnemyEnableWeapons As Boolean = False
    '
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Kernel32 profile-string API, called only through ReadINI and WriteINI.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Supplies Decide in Enemy_Tick on every tick an enemy exists.
    ''' </summary>
    Private Shared TRandom As New Random(DateTime.Now.Millisecond) 'Combine with a random class
    Private Shared TRandom2 As New Random(DateTime.Now.Second) 'Combine with a random class
    ''' <summary>
    ''' INI path passed to ReadINI, WriteINI and checkIniExists.
    ''' </summary>
    Dim iniFile As String
    Dim QuickSilverKey As Integer ' DEFAULT QUICKSILVER ACTIVATION KEY
    ''' <summary>
    ''' Multiplier for the player's forward push in general_tick and for both pushes of an enemy
    ''' blow in Enemy_Tick; general_tick floors it at 0.
    ''' </summary>
    Dim Speed As Integer
    Dim TimeScaleKey As Integer
    Dim TimeScaleIncreaseKey As Integer
    Dim TimeScaleDecreaseKey As Integer
    Dim EnemySpawnKey As Integer
    Private Group As Group = Player.Group
    Public UseQuickSilverModel As Boolean = False

#Region " Change Models "
    Public TimeAux As DateTime
    Dim EffectsID As Integer
    Private rndAnim As New Random
    ''' <summary>
    ''' Model used by EnemyEvent for every spawned enemy.
    ''' </summary>
    Public PedModel As New Model("m_y_cowboy_01")
    Public allyPed As Ped = Nothing
    Public enemyPed As Ped = Nothing
    Public enemyBlip As Blip = Nothing
#End Region

#Region " Decisions And Times "
    ''' <summary>
    ''' World time scale used while slow motion is on. The keys keep it between 0.0 and 1.0, apart
    ''' from the -25 marker that general_tick writes.
    ''' </summary>
    Private TimeScale As Double
    ''' <summary>
    ''' Player animation speed applied when slow motion is off: 1.75 normally, or 2.729 in melee
    ''' while game key 1 is not held.
    ''' </summary>
    Private PlayerSpeedValue As Double
    ''' <summary>
    ''' Enemy animation speed outside slow motion, set once in the constructor.
    ''' </summary>
    Private EnemySpeedValue As Double
    Private timeWaitSearchTargets As Double = 0.0
    Private targetAuxRoll As Double = 0.0
    ''' <summary>
    ''' Random value from 200 to 399 drawn in Enemy_Tick; values up to 225 (26 of 200, about 13%)
    ''' set DecisionTaken, which allows close-range blows on that tick.
    ''' </summary>
    Private Decide As Double = 0
    Private Decide2 As Double = 0
    Public DecisionTaken As Boolean = False
    Public TimeScaleOn As Boolean = False
    ''' <summary>
    ''' Read by both Tick handlers to switch to the higher animation multipliers. It changes only
    ''' while TimeScale is exactly 0.0, so it keeps its last value once the scale rises.
    ''' </summary>
    Public TimeScaleZero As Boolean = False
    Public EnemyTimeScale As Boolean = False
#End Region



    Public Sub New()
        ' Both Tick handlers run at this interval, so each per-tick step, such as the 0.1
        ' time-scale change while a key is held, repeats at this rate.
        Interval = 10

        'SETTINGS
        Native.Function.Call("REQUEST_MODEL", 3.7211791E+9F)
        ' Asks the game to load models by hash ahead of use.
        Native.Function.Call("REQUEST_MODEL", &H6F0783F5)

        ' Each missing setting is written with its default and a single Save then persists them
        ' all, so the reads below find the stored values.
        If Settings.GetValueString("QuickSilverKey", "Main") = "" Then Settings.SetValue("QuickSilverKey", "Main", Keys.M)
        If Settings.GetValueString("UseQuickSilverModel", "Main", "") = "" Then Settings.SetValue("UseQuickSilverModel", "Main", "1")
        If Settings.GetValueString("EnemySpawnKey", "Main", "") = "" Then Settings.SetValue("EnemySpawnKey", "Main", Keys.PageDown)
        If Settings.GetValueString("Speed", "General", "") = "" Then Settings.SetValue("Speed", "General", 8)
        If Settings.GetValueString("bTimeScale", "General", "") = "" Then Settings.SetValue("bTimeScale", "General", Keys.R)
        If Settings.GetValueString("bTimeScaleIncrease", "General", "") = "" Then Settings.SetValue("bTimeScaleIncrease", "General", Keys.E)
        If Settings.GetValueString("bTimeScaleDecrease", "General", "") = "" Then Settings.SetValue("bTimeScaleDecrease", "General", Keys.Q)
        If Settings.GetValueString("EffectsEnabled", "General", "") = "" Then Settings.SetValue("EffectsEnabled", "General", "1")
        If Settings.GetValueString("EnemyEnableWeapons", "General", "") = "" Then Settings.SetValue("EnemyEnableWeapons", "General", "1")
        Settings.Save()

        ' Keys are stored as their integer codes and compared against e.Key in keyDown.
        QuickSilverKey = Settings.GetValueKey("QuickSilverKey", "Main", Keys.M)
        UseQuickSilverModel = Settings.GetValueKey("UseQuickSilverModel", "Main", "1") = "1"
        EnemySpawnKey = Settings.GetValueKey("EnemySpawnKey", "Main", Keys.PageDown)
        Speed = Settings.GetValueKey("Speed", "General", 8)
        TimeScaleKey = Settings.GetValueKey("bTimeScale", "General", Keys.R)
        TimeScaleIncreaseKey = Settings.GetValueKey("bTimeScaleIncrease", "General", Keys.E)
        TimeScaleDecreaseKey = Settings.GetValueKey("bTimeScaleDecrease", "General", Keys.Q)
        ' These flags are on only when the stored string is exactly "1".
        EffectsEnabled = Settings.GetValueString("EffectsEnabled", "General", "1") = "1"
        EnemyEnableWeapons = Settings.GetValueString("EnemyEnableWeapons", "General", "1") = "1"

        ' Starting slow-motion scale. general_tick overwrites it with -25 on any tick where the
        ' mode is on and slow motion is off.
        TimeScale = 0.2
        EnemySpeedValue = 1.75

    End Sub

    ''' <summary>
    ''' Handles only the key presses. The per-tick work happens in the Tick handlers, which read the
    ''' flags set here.
    ''' </summary>
    Public Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown

        If e.Key = QuickSilverKey Then
            QuickSilverOn = Not QuickSilverOn
            If QuickSilverOn Then
                If UseQuickSilverModel Then
                    Player.Model = New Model("m_y_cowboy_01")
                End If
                Player.NeverGetsTired = True
                Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
                msg("The Flash!!!", 2000)
            ElseIf Not QuickSilverOn Then
                If UseQuickSilverModel Then
                    Player.Model = New Model("player")
                End If
                ' Stops the player's current tasks before animation speeds and world time are
                ' restored to normal.
                Player.Character.Task.ClearAllImmediately()
                Player.NeverGetsTired = False
                Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
                'Char set All Anims Speed
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 1.0)
                Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, 1.0)
                Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, 1.0)
                Game.TimeScale = 1.0
                ' This is 0.0 rather than the -25 marker, and general_tick does not touch it while
                ' the mode is off. If TimeScaleOn is still set when the mode returns, the first
                ' tick therefore applies a scale of 0.0, not 0.2.
                TimeScale = 0.0
                msg("Niko!!!", 2000)
            End If
        End If

        ' Turning this off neither deletes nor resets the enemy ped; Enemy_Tick simply stops
        ' driving it.
        If e.Key = EnemySpawnKey Then
            QuickSilverEnemy = Not QuickSilverEnemy
            If QuickSilverEnemy Then
                EnemyEvent()
            End If
        End If

        ' Slow motion can only be toggled while the mode is on. Switching the mode off does not
        ' clear TimeScaleOn.
        If QuickSilverOn Then
            If e.Key = TimeScaleKey Then
                TimeScaleOn = Not TimeScaleOn
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks a spawn point near the player, replaces any previous enemy, and sets up the new one to
    ''' fight the player.
    ''' </summary>
    Private Sub EnemyEvent()
            If QuickSilverEnemy Then
                msg("Creating New enemy", 2000)
                ' The pavement lookup can return a point farther away than the random point it
                ' started from, so anything beyond 50 units falls back to the raw point.
                tmpPos = World.GetNextPositionOnPavement(Player.Character.Position.Around(50)) 'Reduced so that Spawn is close or Run Super Fast like mine shows :)
                If tmpPos.DistanceTo(Player.Character.Position) > 50.0F Then 'changed form 100 to 50 for same reason
                    tmpPos = Player.Character.Position.Around(50) 'changed form 100 to 50 for same reason
                End If
                ' Only one enemy exists at a time. The old one is deleted first, and Wait yields
                ' for 100 ms before the new one is created.
                If Exists(enemyPed) Then enemyPed.Delete()
                Wait(100) 'reduced from 200 to 100
                ' ToGround moves the chosen point down to ground level so the ped is not created
                ' in mid-air.
                enemyPed = World.CreatePed(PedModel, tmpPos.ToGround())
                If Exists(enemyPed) Then
                    enemyBlip = enemyPed.AttachBlip()
                    enemyBlip.Color = CType(3, BlipColor)
                    enemyPed.BecomeMissionCharacter()
                    enemyPed.CurrentRoom = Player.Character.CurrentRoom
                    enemyPed.SetPathfinding(True, True, True)
                    enemyPed.AlwaysDiesOnLowHealth = False
                    enemyPed.Enemy = True
                    enemyPed.WillDoDrivebys = True
                    enemyPed.PriorityTargetForEnemies = True
                    enemyPed.CanSwitchWeapons = True
                    enemyPed.DuckWhenAimedAtByGroupMember = True
                    enemyPed.WillFlyThroughWindscreen = True
                    enemyPed.Accuracy = 100
                    ' Sets the enemy on the player. Enemy_Tick repeats both calls whenever the
                    ' enemy goes idle.
                    enemyPed.StartKillingSpree(True)
                    enemyPed.Task.FightAgainst(Player.Character)
                    enemyPed.MaxHealth = 300
                    enemyPed.Armor = 300
                    enemyPed.Health = 300
                    enemyPed.MakeProofTo(False, True, False, False, False)
                    If EnemyEnableWeapons = False Then
                        enemyPed.Weapons.RemoveAll()
                    Else
                    ' The fallback loadout is given only if the MP5 ammo reads back as 0 after
                    ' being set to 300.
                    enemyPed.Weapons.MP5.Ammo = 300
                    enemyPed.Weapons.MP5.Select()
                    If enemyPed.Weapons.MP5.Ammo = 0 Then
                        enemyPed.Weapons.RocketLauncher.Ammo = 50
                        enemyPed.Weapons.Grenades.Ammo = 50
                        enemyPed.Weapons.AssaultRifle_M4.Ammo = 600
                        enemyPed.Weapons.DesertEagle.Ammo = 1500
                        enemyPed.Weapons.BarettaShotgun.Ammo = 80
                    End If
                    End If
                End If
            End If
    End Sub

            Public Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
            End Sub

    ''' <summary>
    ''' Triggers the same particle effect on eight bones of the given ped, at scale 0.25 for the
    ''' first and 0.15 for the rest. It is called every tick for the player while moving, and for a
    ''' living enemy.
    ''' </summary>
    Public Sub Effects(ByVal EffectsPed As Ped)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H4B2, 0.25)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H3DF1, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H3E01, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H1A4, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H1A9, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H4D0, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H4C3, 0.15)
        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_yellow", EffectsPed, 0, 0, 0, 0, 0, 0, &H4B4, 0.15)
    End Sub

    Dim RunDir As Vector3
    ''' <summary>
    ''' Drives the player side: running force, animation speeds, world time scale and health
    ''' refills, all gated by QuickSilverOn.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick

        ' While slow motion is on and the scale is exactly 0.0, TimeScaleZero flips on each pass.
        If TimeScaleOn Then
            If TimeScale = 0.0 Then
                TimeScaleZero = Not TimeScaleZero
            End If
        End If

        '-------------------------------------------------QUICKSILVER--------------------------------------------------------
        If QuickSilverOn Then
            If Not Player.Character.isInAir AndAlso Not Player.Character.isRagdoll Then
                ' The player is pushed only while on the ground, not ragdolling, and holding game
                ' key 1.
                If Game.isGameKeyPressed(CType(1, GTA.GameKey)) Then
                    PlayerSpeedValue = 1.75
                    If Game.isGameKeyPressed(CType(1090, GTA.GameKey)) OrElse Game.isGameKeyPressed(CType(1092, GTA.GameKey)) OrElse Game.isGameKeyPressed(CType(1093, GTA.GameKey)) Then
                        ' The horizontal force is the facing direction scaled by Speed, and the
                        ' vertical part is left unscaled. For example, Speed 8 with direction
                        ' (0.6, 0.8, 0) gives a force of (4.8, 6.4, 0).
                        RunDir.X = Player.Character.Direction.X * Me.Speed
                        RunDir.Y = Player.Character.Direction.Y * Me.Speed
                        RunDir.Z = Player.Character.Direction.Z
                        Player.Character.ApplyForce(RunDir)
                    End If
                    ' While moving, the speed is applied here. In the other branch
                    ' PlayerSpeedValue only changes, and it is applied at the slow-motion-off step
                    ' below.
                    Native.Function.Call("set_char_all_anims_speed", Player.Character, PlayerSpeedValue)
                    If EffectsEnabled = True Then
                        Effects(Player.Character)
                    End If
                Else
                    If Player.Character.isInMeleeCombat Then
                        PlayerSpeedValue = 2.729F
                    Else
                        PlayerSpeedValue = 1.75
                    End If
                    Me.Speed -= 0.5
                    If Me.Speed < 0 Then
                        Me.Speed = 0
                    End If
                End If
            End If

            'ENEMIES AND IA SLOWED TO ZERO----------------------------------------------------------------------------------
            If TimeScaleOn Then
                ' The scale is applied before the keys adjust it, so a change shows on the next
                ' tick. Holding the increase key from 0.2 reaches about 0.5 after three ticks and
                ' stops at 1.0.
                Game.TimeScale = TimeScale
                msg("FlashTime", 2000)
                ' -25 lies outside the 0.0 to 1.0 key range. The slow-motion-off branch writes it
                ' every tick, so it marks the first tick after slow motion is switched on, which
                ' starts slow motion at 0.2.
                If TimeScale = -25 Then 'To avoid wrong speed set to enemies on re-enter
                    ' The player's animation multipliers are raised well above normal while world
                    ' time is slowed.
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 18.372F)
                    Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, 12.9638F)
                    Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, 15.4876F)
                    TimeScale = 0.2
                    Game.TimeScale = TimeScale
                End If
                ' ElseIf gives the increase key priority when both keys are held.
                If Game.isKeyPressed(TimeScaleIncreaseKey) Then
                    TimeScale += 0.1
                    If TimeScale > 1.0 Then TimeScale = 1.0
                ElseIf Game.isKeyPressed(TimeScaleDecreaseKey) Then
                    TimeScale -= 0.1
                    ' Once the scale reaches 0.0, TimeScaleZero flips every tick, so the block
                    ' below and the enemy's 10.0 speed apply on alternate ticks.
                    If TimeScale < 0.0 Then TimeScale = 0.0
                End If
                If TimeScaleZero Then
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 18.6273F)
                    Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, 13.446F)
                    Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, 15.819F)
                End If
            Else
                ' With slow motion off, one speed value drives all three animation rates, world
                ' time returns to normal, and the -25 marker is set for the next switch-on.
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, PlayerSpeedValue)
                Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, PlayerSpeedValue)
                Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, PlayerSpeedValue)
                Game.TimeScale = 1.0F
                TimeScale = -25
            End If
        End If

        If QuickSilverOn Then

            ' Every tick while the mode is on, the maximums are pinned to 100 and health and
            ' armour are refilled to 100.
            Player.MaxHealth = 100
            Player.Character.MaxHealth = 100
            Player.Character.Health = 100
            Player.MaxArmor = 100
            Player.Character.Armor = 100

            Dim armor As Integer = Player.Character.Armor
            Dim health As Integer = Player.Character.Health

            'ARMOR
            If Player.Character.isAlive Then
                If armor < 100 Then
                    Player.Character.Armor += 0.0
                End If
            End If
            'HEALTH
            If Player.Character.isAlive Then
                If armor < health Then
                    Player.Character.Health += 0.0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drives the enemy side: re-tasks an idle enemy, removes its blip on death, shows effects,
    ''' makes random close-range blows on nearby peds, and sets its animation speed to match slow
    ''' motion.
    ''' </summary>
    Private Sub Enemy_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        If QuickSilverEnemy AndAlso Exists(enemyPed) Then
            If enemyPed.isIdle Then
                enemyPed.StartKillingSpree(True)
                enemyPed.Task.FightAgainst(Player.Character)
            End If
        End If

        '------------------------------------------------- ENEMY CODE --------------------------------------------------------

        If QuickSilverEnemy Then
            If Exists(enemyPed) Then
                ' Only the blip is removed on death. The dead ped stays until the next spawn
                ' deletes it.
                If enemyPed.isDead AndAlso Not enemyPed.isAlive Then
                    If enemyBlip.Exists Then
                        enemyBlip.Delete()
                    End If
                End If
                If EffectsEnabled = True Then
                    If enemyPed.isAlive Then
                        Effects(enemyPed)
                    End If
                End If

                Decide = TRandom.Next(200, 400)
                If Decide <= 225 Then
                    DecisionTaken = True
                Else
                    DecisionTaken = False
                End If

            Dim allPeds As Ped() = World.GetAllPeds()

            If Exists(allPeds) = True Then
                For Each Ped As Ped In allPeds
                    ' Each candidate must be a different ped that is alive and on foot, and the
                    ' enemy itself must still be alive.
                    If Exists(Ped) = True AndAlso Ped <> enemyPed AndAlso enemyPed.isAlive AndAlso Not enemyPed.isDead AndAlso Ped.isAlive AndAlso Not Exists(Ped.CurrentVehicle) Then
                        If enemyPed.Position.DistanceTo(Ped.Position) < 2.0 Then
                            If DecisionTaken = True Then
                                enemyPed.PreventRagdoll = True
                                enemyPed.isRagdoll = False

                                Dim lowblowRight As String = "lowblow_r"
                                Dim lowblowLeft As String = "lowblow_l"
                                Dim animset As New AnimationSet("melee_player_unarmed")
                                Native.Function.Call("REQUEST_ANIMS", animset.Name)

                                ' Next(0, 2) returns 0 or 1, so each side is played with equal
                                ' chance.
                                If rndAnim.Next(0, 2) < 1 Then
                                    enemyPed.Animation.Play(animset, lowblowLeft, 8.0)
                                Else
                                    enemyPed.Animation.Play(animset, lowblowRight, 8.0)
                                End If

                                If enemyPed.Animation.isPlaying(animset, lowblowRight) OrElse enemyPed.Animation.isPlaying(animset, lowblowLeft) Then
                                    ' The blow lands only if the target is within 1 unit of either
                                    ' of two enemy bone positions.
                                    If Ped.Position.DistanceTo(enemyPed.GetBonePosition(CType(1232, Bone))) < 1.0 OrElse Ped.Position.DistanceTo(enemyPed.GetBonePosition(CType(1219, Bone))) < 1.0 Then
                                        ' The enemy is turned toward the target and pushed toward
                                        ' it. The target is then pushed along the enemy's facing,
                                        ' scaled by Speed horizontally and unscaled vertically.
                                        enemyPed.Heading = Helper.DirectionToHeading(Ped.Position - enemyPed.Position)
                                        enemyPed.ApplyForce(Vector3.Normalize(Ped.Position - enemyPed.Position) * Speed)
                                        enemyForce.X = enemyPed.Direction.X * Speed
                                        enemyForce.Y = enemyPed.Direction.Y * Speed
                                        enemyForce.Z = enemyPed.Direction.Z
                                        Ped.ApplyForce(enemyForce)

                                        Ped.PreventRagdoll = False
                                        ' The target ragdolls for 2000 ms and takes damage through
                                        ' the native call.
                                        Ped.ForceRagdoll(2000, False)
                                        Native.Function.Call("damage_char", Ped, 9, 0)
                                    End If
                                End If
                                ' This pauses the whole script inside the loop, so each close ped
                                ' adds 100 ms to the tick, whether or not the blow landed.
                                Wait(100)
                                ' Ragdoll prevention is lifted only if the target is farther than
                                ' 5 units after the wait; otherwise it stays on until a later
                                ' pass.
                                If Not Ped.Position.DistanceTo(enemyPed.Position) <= 5 Then
                                    enemyPed.PreventRagdoll = False
                                End If

                                enemyPed.StartKillingSpree(True)
                                enemyPed.Task.FightAgainst(Player.Character)
                            End If
                        End If
                    End If
                Next
            End If
            End If
        End If

        'ENEMIES SLOWED TO ZERO
        If QuickSilverEnemy Then
            ' During slow motion the enemy gets a fixed speed of 5.0, raised to 10.0 on
            ' TimeScaleZero ticks. Otherwise it uses EnemySpeedValue.
            If Exists(enemyPed) Then
            If TimeScaleOn Then
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", enemyPed, 5.0F)
                Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", enemyPed, 5.0F)
                Native.Function.Call("Set_Char_Climb_Anim_Rate", enemyPed, 5.0F)
                If TimeScaleZero Then
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", enemyPed, 10.0F)
                    Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", enemyPed, 10.0F)
                    Native.Function.Call("Set_Char_Climb_Anim_Rate", enemyPed, 10.0F)
                End If
            Else
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", enemyPed, EnemySpeedValue)
                Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", enemyPed, EnemySpeedValue)
                Native.Function.Call("Set_Char_Climb_Anim_Rate", enemyPed, EnemySpeedValue)
            End If
            End If
        End If
    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles Me.ConsoleCommand

    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles MyBase.PerFrameDrawing

    End Sub

    ''' <summary>
    ''' Prints sMsg on screen for the given number of milliseconds. general_tick calls it on every
    ''' slow-motion tick, so "FlashTime" keeps being reshown.
    ''' </summary>
    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub


    ''' <summary>
    ''' Reads through a 500-character buffer, so the API truncates longer values. The default is
    ''' returned when the key is absent.
    ''' </summary>
    Private Function ReadINI(ByVal key_name As String, _
    ByVal section_name As String, _
    ByVal default_value As String) As String
        ' Create a StringBuilder to hold the result.
        Dim res As New System.Text.StringBuilder(500)

        ' Get the value.
        GetPrivateProfileString(section_name, key_name, default_value, _
            res, res.Capacity, _
            iniFile)

        ' Return the result.
        Return res.ToString
    End Function

    ' Store a string value into an INI file entry.
    Private Sub WriteINI(ByVal key_name As String, _
    ByVal section_name As String, _
    ByVal value As String)
        ' Store the value.
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    ' Check if ini file exists
    Private Sub checkIniExists()
        ' The new file is created empty and disposed at once so its handle is released, then Wait
        ' yields for 100 ms.
        If Not (File.Exists(iniFile)) Then
            File.CreateText(iniFile).Dispose()
            Wait(100)
        End If
    End Sub


    ''' <summary>
    ''' An empty or missing key is first written with def and then read back. For example, an absent
    ''' key with def "1" stores "1" and returns "1".
    ''' </summary>
    Private Function Read_INI_String(ByVal opt As String, _
    ByVal category As String, _
    ByVal def As String) As String
        If ReadINI(opt, category, "") = "" Then
            WriteINI(opt, category, def)
        End If
        Return ReadINI(opt, category, def)
    End Function


#Region "Time Scale"

    ''' <summary>
    ''' Reused in Enemy_Tick for the push given to a struck ped.
    ''' </summary>
    Dim enemyForce As Vector3
    ''' <summary>
    ''' Holds the spawn point chosen in EnemyEvent.
    ''' </summary>
    Private tmpPos As Vector3
    Private EnemyKickForce As Vector3

#End Region


End Class
