Imports GTA.Math
Imports Hook
Imports Xunit

''' <summary>Base of the attack tests: the rider in an attack mode, targets in front, charges by held frames.</summary>
Public MustInherit Class AttackTest
    Inherits GameTest

    Protected Shared ReadOnly Attack As Integer = CInt(THelper.controls.INPUT_VEH_ATTACK)

    ''' <summary>Transforms; the attack mode is then switched the given times on from Fireball.</summary>
    Protected Sub Rider(switches As Integer)
        Transform()
        Switch(switches)
    End Sub

    Protected Sub Switch(times As Integer)
        For i = 1 To times
            Host.Press(CInt(THelper.controls.INPUT_PICKUP), 50)
            Host.Run(50)
        Next
    End Sub

    Protected Function Spawn(kind As String, model As String, x As Single, y As Single) As EntityData
        Return W.Data(Host.Spawn(kind, model, New Vector3(x, y, 0)).Handle)
    End Function

    ''' <summary>A ped at (x, y), aimed at until it is the target.</summary>
    Protected Function Target(x As Single, y As Single) As EntityData
        Dim ped = Spawn("ped", "a_m_y_genstreet_01", x, y)
        AimAt(ped)
        Return ped
    End Function

    ''' <summary>Points the camera at the entity and waits until the target marker is drawn over it.</summary>
    Protected Sub AimAt(e As EntityData)
        Host.Aim(e.Position)
        Assert.True(RunUntil(Function() W.Drawn.Markers.Any(Function(m) System.Math.Abs(m.Position.X - e.Position.X) < 0.5 AndAlso System.Math.Abs(m.Position.Y - e.Position.Y) < 0.5), 10000))
    End Sub

    ''' <summary>Holds attack for a number of frames (the script ticks once a frame), then lets it go.</summary>
    Protected Sub Charge(n As Integer)
        Host.Hold(Attack, True)
        Frames(n)
        Host.Hold(Attack, False)
    End Sub

    Protected Sub Frames(n As Integer)
        For i = 1 To n
            Host.Run(1)
        Next
    End Sub

    ''' <summary>The running looped effects of a name on an entity.</summary>
    Protected Function Fx(e As EntityData, name As String) As List(Of Effect)
        Return LiveFx(Function(x) x.Entity = e.Handle AndAlso x.Fx = name)
    End Function
End Class

Public Class AttackTests
    Inherits AttackTest

    <Fact>
    Public Sub FireballChargesOnTheHandExplodesAtTheTargetAndLeavesGroundFires()
        Rider(0)
        Dim ped = Target(0, 8), at = ped.Position
        Dim ball = W.Entities.Single(Function(e) e.AttachedTo = W.Player.Handle AndAlso e.AttachBone = CInt(GTA.Bone.SKEL_R_Hand))
        Assert.False(ball.Visible)
        Assert.DoesNotContain(W.LoopedEffects, Function(x) x.Entity = ball.Handle)
        Host.Hold(Attack, True)
        Host.Run(500)
        Dim charging = LiveFx(Function(x) x.Entity = ball.Handle)
        Assert.NotEmpty(charging)
        Assert.Empty(W.Explosions)
        Host.Hold(Attack, False)
        Assert.True(RunUntil(Function() W.Explosions.Count > 0, 3000))
        Assert.InRange(W.Explosions(0).Position.DistanceTo(at), 0, 1.5)
        Assert.True(ped.Health < ped.MaxHealth)
        Assert.False(ball.Exists)
        Assert.All(charging, Sub(x) Assert.True(x.Stopped))
        Assert.Contains(W.Fires, Function(f) f.Position.DistanceTo(New Vector3(at.X, at.Y, 0)) < 1.5)
        Dim lit = W.Fires.Min(Function(f) f.Started)
        Assert.True(RunUntil(Function() W.Fires.All(Function(f) f.Removed), 12000))
        Assert.True((Date.Now - lit).TotalMilliseconds >= 7500)
    End Sub

    <Fact>
    Public Sub FlameStreamBurnsWhatIsInFrontWhileAttackIsHeld()
        Rider(3)
        Dim behind = Spawn("ped", "a_m_y_genstreet_01", 0, -5)
        Dim ped = Target(0, 6)
        Host.Hold(Attack, True)
        Assert.True(RunUntil(Function() ped.OnFire AndAlso ped.Health < ped.MaxHealth, 3000))
        Dim flames = Fx(W.Player, "ent_sht_flame")
        Assert.NotEmpty(flames)
        Assert.NotEmpty(Fx(ped, "scr_ex2_jeep_engine_fire"))
        Host.Hold(Attack, False)
        Host.Run(100)
        Assert.All(flames, Sub(x) Assert.True(x.Stopped))
        Assert.False(behind.OnFire)
        Assert.Equal(behind.MaxHealth, behind.Health)
    End Sub

    <Fact>
    Public Sub ChainComesOutIsPulledInAndSmashesHitsOrBurnsByTheCharge()
        Rider(1)
        Dim pieces = ChainPieces()
        ' Leaving the chain modes pulls the chain in; coming back brings it out again.
        Switch(2)
        Assert.True(RunUntil(Function() pieces.All(Function(p) Not p.Exists), 5000))
        Switch(2)
        ChainPieces()

        ' A short charge smashes the ground in front.
        Dim smashed = Target(0, 6)
        Charge(3)
        Assert.True(RunUntil(Function() smashed.Health < smashed.MaxHealth, 4000))
        Assert.Contains(W.TriggeredEffects, Function(x) x.Fx = "ent_ray_pro1_vault_exp2")
        Assert.NotEmpty(W.Decals)

        ' A middle one pulls the target in and hurts it.
        ChainPieces()
        Dim hit = Target(-5, 6), from = hit.Position
        Charge(12)
        Assert.True(RunUntil(Function() hit.Health < hit.MaxHealth, 4000))
        Assert.Equal(hit.MaxHealth - 150, hit.Health)
        ' The pull can end with the blow in the same tick (the chain tip already at the hold point), before the target moves.
        Assert.True(RunUntil(Function() hit.Position.DistanceTo(from) > 3, 1000))

        ' A long one holds the target burning, then bursts it.
        ChainPieces()
        Dim burnt = Target(5, 6)
        Charge(30)
        Assert.True(RunUntil(Function() burnt.Invincible AndAlso Fx(burnt, "scr_ojdg4_train_fire").Any(), 5000))
        Assert.True(RunUntil(Function() Not burnt.Visible, 9000))
        Assert.True(burnt.Health < burnt.MaxHealth)
        Assert.True(RunUntil(Function() Not burnt.Exists, 4000))

        ' A target gone in the burn lets the rider go and puts out his flames.
        ChainPieces()
        Dim gone = Target(-2, 10)
        Charge(30)
        Assert.True(RunUntil(Function() Fx(W.Player, "ent_sht_flame").Any(), 5000))
        Dim flames = Fx(W.Player, "ent_sht_flame")
        W.Delete(gone)
        Assert.True(RunUntil(Function() flames.All(Function(x) x.Stopped) AndAlso Not W.Player.Frozen, 1000))

        ' Leaving the chain modes in a hit pulls the chain in only once the hit has landed and the rider is let go.
        ChainPieces()
        Dim cut = Target(-3, 8)
        Charge(12)
        Assert.True(RunUntil(Function() W.Player.Frozen, 1000))
        Switch(2)
        Assert.True(RunUntil(Function() cut.Health < cut.MaxHealth AndAlso Not W.Player.Frozen, 4000))
    End Sub

    ''' <summary>The chain's pieces (the props its flames burn on), once it is out and hangs at the rider, as a user sees it before a charge (the pull-in of a flung chain can take seconds).</summary>
    Private Function ChainPieces() As List(Of EntityData)
        Dim pieces = Function() LiveFx(Function(x) x.Fx = "ent_amb_fbi_fire_lg").Select(Function(x) W.Data(x.Entity)).ToList()
        Assert.True(RunUntil(Function() pieces().Count > 0 AndAlso pieces().All(Function(p) p.Position.DistanceTo(W.Player.Position) < 5), 15000))
        Assert.All(pieces(), Sub(p) Assert.True(p.Exists))
        Return pieces()
    End Function

    <Fact>
    Public Sub PenanceStareStunsGrabsAndBurnsOrFinishesByItsCharge()
        Rider(2)
        Dim stunned = Target(-4, 6)
        Charge(10)
        Assert.True(RunUntil(Function() stunned.Anims.Any(Function(a) a.Dict = "stungun@standing"), 2000))

        Dim grabbed = Target(4, 6)
        Charge(50)
        Dim released = Date.Now
        Assert.True(RunUntil(Function() grabbed.AttachedTo <> 0 AndAlso Fx(grabbed, "ent_amb_fbi_fire_wall_lg").Any(), 6000))
        Assert.Equal(grabbed.MaxHealth, grabbed.Health)
        Assert.True(RunUntil(Function() grabbed.Health < grabbed.MaxHealth, 10000))
        Assert.True((Date.Now - released).TotalMilliseconds > 8000)
        Assert.Equal(0, grabbed.AttachedTo)

        Dim finished = Target(-2, 12)
        Charge(100)
        Assert.True(RunUntil(Function() Not finished.Exists, 10000))
        Assert.True(finished.Dead)
    End Sub

    <Fact>
    Public Sub AimLiftsAnEntityAndAttackThrowsItAtTheTargetOrAModeSwitchLetsItGo()
        Rider(1)
        Dim lift = Function(p As EntityData) As Boolean
                       Host.Press(CInt(THelper.controls.INPUT_VEH_AIM), 50)
                       Return RunUntil(Function() p.Position.Z > p.RestHeight + 0.3 AndAlso p.Position.DistanceTo(W.Player.Position) < 3, 3000)
                   End Function
        Dim other = Target(-4, 6)
        Assert.True(lift(other))
        Switch(2)
        Assert.True(RunUntil(Function() other.AttachedTo = 0 AndAlso other.Visible AndAlso other.Collision, 3000))
        Switch(2)
        Dim ped = Target(0, 6)
        Dim car = Spawn("vehicle", "blista", 10, 10)
        Assert.True(lift(ped))
        AimAt(car)
        Host.Press(Attack, 50)
        Assert.True(RunUntil(Function() ped.Position.DistanceTo(car.Position) < 3, 4000))
        Assert.True(ped.Health < ped.MaxHealth)
    End Sub
End Class
