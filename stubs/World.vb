' Stand-in for the game and its script host: the game's world, its peds and its player, with
' only the members that QuickSilver.vb calls. Its only physics is that a force moves a ped.
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Game
        Public Shared Property TimeScale As Single = 1
        Friend Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Friend Shared ReadOnly HeldGameKeys As New HashSet(Of Integer)
        Friend Shared LocalPlayer As Player

        ''' <summary>
        ''' Only keys added with the host's hold command count, so a key sent with the key command
        ''' is never pressed here; the game reads the real keyboard.
        ''' </summary>
        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            ' Likewise only numbers added with the host's hold game command count as pressed.
            Return HeldGameKeys.Contains(key)
        End Function
    End Class

    Public NotInheritable Class World
        Friend Shared ReadOnly Peds As New List(Of Ped)

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Dim ped As New Ped With {.Number = Peds.Count + 1, .Model = model, .Position = position}
            Peds.Add(ped)
            Return ped
        End Function

        Public Shared Function GetAllPeds() As Ped()
            Return Peds.Where(Function(ped) Not ped.Deleted).ToArray()
        End Function

        ' There is no street map: every point counts as pavement.
        Public Shared Function GetNextPositionOnPavement(position As Vector3) As Vector3
            Return position
        End Function
    End Class

    Public Structure Vector3
        Private Shared ReadOnly random As New Random()
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, factor As Single) As Vector3
            Return New Vector3(a.X * factor, a.Y * factor, a.Z * factor)
        End Operator

        Public Shared Function Normalize(v As Vector3) As Vector3
            Return v * (1 / v.DistanceTo(New Vector3()))
        End Function

        Public Function DistanceTo(v As Vector3) As Single
            Dim d = Me - v
            Return CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y + d.Z * d.Z))
        End Function

        Public Function Around(radius As Single) As Vector3
            Dim angle = random.NextDouble() * 2 * Math.PI, distance = random.NextDouble() * radius
            Return New Vector3(CSng(X + distance * Math.Cos(angle)), CSng(Y + distance * Math.Sin(angle)), Z)
        End Function

        ' The ground lies at height 0.
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function
    End Structure

    Public Class Ped
        Friend Number As Integer
        Friend Deleted, KillingSpree, MissionCharacter As Boolean
        Friend Pathfinding, Proofs As Boolean()
        Private blip As Blip
        Public Model As Model
        Public Position As Vector3
        Public Heading As Single
        Public Health As Integer = 100, MaxHealth As Integer = 100, Armor As Integer, Accuracy As Integer
        Public isInAir, isInMeleeCombat, isRagdoll, PreventRagdoll As Boolean
        Public AlwaysDiesOnLowHealth, Enemy, WillDoDrivebys, PriorityTargetForEnemies, CanSwitchWeapons, DuckWhenAimedAtByGroupMember, WillFlyThroughWindscreen As Boolean
        Public CurrentRoom As Room
        ''' <summary>
        ''' Always Nothing here, so a ped is never in a vehicle, unlike the game, where this is the
        ''' vehicle the ped sits in.
        ''' </summary>
        Public ReadOnly CurrentVehicle As Object = Nothing
        Public ReadOnly Task As New Tasks()
        Public ReadOnly Weapons As New Weapons()
        Public ReadOnly Animation As New Animations()

        ' Heading 0 faces +Y, and the heading grows to the left.
        Public ReadOnly Property Direction As Vector3
            Get
                Dim angle = Heading * Math.PI / 180
                Return New Vector3(CSng(-Math.Sin(angle)), CSng(Math.Cos(angle)), 0)
            End Get
        End Property

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Health > 0 AndAlso Not Deleted
            End Get
        End Property

        Public ReadOnly Property isDead As Boolean
            Get
                Return Not isAlive
            End Get
        End Property

        Public ReadOnly Property isIdle As Boolean
            Get
                Return Task.Target Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are ignored and the ragdoll never ends, whereas the game ends it after
        ''' the given milliseconds.
        ''' </summary>
        Public Sub ForceRagdoll(ms As Integer, b As Boolean)
            isRagdoll = True
        End Sub

        Public Sub ApplyForce(force As Vector3)
            Position = New Vector3(Position.X + force.X, Position.Y + force.Y, Position.Z + force.Z)
        End Sub

        Public Sub StartKillingSpree(b As Boolean)
            KillingSpree = b
        End Sub

        Public Sub BecomeMissionCharacter()
            MissionCharacter = True
        End Sub

        Public Sub SetPathfinding(a As Boolean, b As Boolean, c As Boolean)
            Pathfinding = {a, b, c}
        End Sub

        Public Sub MakeProofTo(a As Boolean, b As Boolean, c As Boolean, d As Boolean, e As Boolean)
            Proofs = {a, b, c, d, e}
        End Sub

        Friend ReadOnly Property AttachedBlip As Blip
            Get
                Return If(blip IsNot Nothing AndAlso blip.Exists, blip, Nothing)
            End Get
        End Property

        Public Function AttachBlip() As Blip
            blip = New Blip()
            Return blip
        End Function

        ''' <summary>
        ''' Every bone gives the ped's own position here, whereas the game gives that bone's
        ''' position.
        ''' </summary>
        Public Function GetBonePosition(bone As Bone) As Vector3
            Return Position
        End Function

        Public Sub Delete()
            Deleted = True
        End Sub

        Public Shared Operator =(a As Ped, b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Ped, b As Ped) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class Tasks
        Friend Target As Ped

        Public Sub FightAgainst(ped As Ped)
            Target = ped
        End Sub

        Public Sub ClearAllImmediately()
            Target = Nothing
        End Sub
    End Class

    Public Class Weapons
        Public ReadOnly MP5 As New Weapon(Me, "MP5"), RocketLauncher As New Weapon(Me, "RocketLauncher"), Grenades As New Weapon(Me, "Grenades")
        Public ReadOnly AssaultRifle_M4 As New Weapon(Me, "AssaultRifle_M4"), DesertEagle As New Weapon(Me, "DesertEagle"), BarettaShotgun As New Weapon(Me, "BarettaShotgun")
        Friend Held As Weapon

        Friend ReadOnly Property All As Weapon()
            Get
                Return {MP5, RocketLauncher, Grenades, AssaultRifle_M4, DesertEagle, BarettaShotgun}
            End Get
        End Property

        Public Sub RemoveAll()
            For Each weapon In All
                weapon.Ammo = 0
            Next
            Held = Nothing
        End Sub
    End Class

    Public Class Weapon
        Private ReadOnly owner As Weapons
        Friend ReadOnly Name As String
        Public Ammo As Integer

        Friend Sub New(owner As Weapons, name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        Public Sub [Select]()
            owner.Held = Me
        End Sub
    End Class

    Public Class Animations
        Private playing As String

        Public Sub Play(animationSet As AnimationSet, name As String, speed As Single)
            playing = animationSet.Name & "/" & name
        End Sub

        Public Function isPlaying(animationSet As AnimationSet, name As String) As Boolean
            Return playing = animationSet.Name & "/" & name
        End Function
    End Class

    Public Class Blip
        Public Color As BlipColor
        Public Exists As Boolean = True

        Public Sub Delete()
            Exists = False
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As Ped = World.CreatePed(New Model("player"), New Vector3())
        Public ReadOnly Group As New Group()
        Public NeverGetsTired As Boolean
        Public MaxHealth As Integer = 100, MaxArmor As Integer = 100

        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(value As Model)
                Character.Model = value
            End Set
        End Property
    End Class

    Public Class Model
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public NotInheritable Class Helper
        Public Shared Function DirectionToHeading(direction As Vector3) As Single
            Return CSng(Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI)
        End Function
    End Class

    Public Class Group
    End Class

    Public Class Room
    End Class

    ' The script only casts numbers to these.
    Public Enum GameKey
        None
    End Enum

    Public Enum Bone
        None
    End Enum

    Public Enum BlipColor
        None
    End Enum

End Namespace
