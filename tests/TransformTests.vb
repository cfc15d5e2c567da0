Imports System.Windows.Forms
Imports GTA.Math
Imports GTA.Native
Imports Hook
Imports Xunit

Public Class TransformTests
    Inherits GameTest

    ''' <summary>
    ''' Kept as an Integer to match the keys of W.Player.Weapons.
    ''' </summary>
    Private Shared ReadOnly Shotgun As Integer = WeaponHash.PumpShotgun

    ''' <summary>A gun in hand and an outfit and prop other than the player's own.</summary>
    Private Sub DressAndArm()
        Host.GiveWeapon("PumpShotgun")
        ' Component 4 and prop 1 are changed, so restoring the outfit is checked against values
        ' other than the player's own.
        [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, GTA.Game.Player.Character, 4, 7, 2, 0)
        [Function].Call(Hash.SET_PED_PROP_INDEX, GTA.Game.Player.Character, 1, 3, 1, True)
    End Sub

    Private Function Outfit() As String
        Dim p = W.Player
        ' Drawables, textures, prop indices and prop textures joined in order into one string that
        ' compares as a whole.
        Return String.Join(",", p.Drawable.Concat(p.Texture).Concat(p.PropIndex).Concat(p.PropTexture))
    End Function

    Private Function Arms() As String
        ' Sorted by key, so the comparison does not depend on dictionary order.
        Return String.Join(",", W.Player.Weapons.OrderBy(Function(w) w.Key))
    End Function

    Private Function Crosshair() As ScreenTexture
        Return W.Drawn.Textures.FirstOrDefault(Function(t) t.File.EndsWith("crosshair.png"))
    End Function

    <Fact>
    Public Sub KeyGTurnsThePlayerIntoTheRider()
        DressAndArm()
        Transform()
        ' Only the first word of each fade record is compared: one fade out, then one fade in.
        Assert.Equal({"out", "in"}, W.Fades.Select(Function(f) f.Split(" "c)(0)))
        Assert.False(W.FadedOut)
        Assert.True(W.Player.Weapons.ContainsKey(Shotgun))
        Assert.Contains(LiveFx(Function(e) e.Entity = W.Player.Handle), Function(e) e.Bone = GTA.Bone.SKEL_Head)
        ' The transform records in the ini that it changed the model.
        Assert.Equal("1", Ini("lastPowerOnChangedModel"))
    End Sub

    <Fact>
    Public Sub KeyGAgainRestoresThePlayer()
        DressAndArm()
        Dim outfit0 = Outfit(), arms0 = Arms()
        Transform()
        ' Waiting for the crosshair puts the rider fully in place before G turns him back.
        Assert.True(RunUntil(Function() Crosshair() IsNot Nothing, 3000))
        Host.Key(Keys.G)
        Assert.Equal("player_zero", W.Player.Model.Name)
        Assert.Equal(arms0, Arms())
        Assert.Equal(outfit0, Outfit())
        Assert.Empty(LiveFx(Function(e) e.Entity = W.Player.Handle))
        Assert.DoesNotContain(W.Entities, Function(e) e.AttachedTo = W.Player.Handle)
        ' The crosshair is checked only after 200 ms of further ticks.
        Host.Run(200)
        Assert.Null(Crosshair())
    End Sub

    <Fact>
    Public Sub PickupCyclesTheAttackModesAndTheModeOutlastsTheRider()
        Transform()
        Dim first = Ini("attackMode"), saved As New List(Of String)
        ' Four presses from the first mode come back to it. Each mode saves a distinct ini value,
        ' and the fourth equals the starting one.
        For Each mode In {"Chain", "Penance stare", """Flame thrower""", "Fireball"}
            NextMode(mode)
            saved.Add(Ini("attackMode"))
        Next
        Assert.Equal(4, saved.Distinct().Count())
        Assert.Equal(first, saved(3))
        ' Leaving the rider on Chain and transforming again, the next press shows Penance stare,
        ' so the mode survives the turn back.
        NextMode("Chain")
        Host.Key(Keys.G)
        Transform()
        NextMode("Penance stare")
    End Sub

    ''' <summary>Presses and releases pickup; the next mode's name shows.</summary>
    Private Sub NextMode(mode As String)
        ' Pickup is held 100 ms and released before the subtitle is checked.
        Host.Press(CInt(THelper.controls.INPUT_PICKUP), 100)
        Host.Run(100)
        Assert.True(RunUntil(Function() W.Subtitles.LastOrDefault()?.Text = "Attackmode: " & mode, 2000))
    End Sub

    <Fact>
    Public Sub APedBeforeTheCameraBecomesTheTarget()
        Transform()
        Assert.True(RunUntil(Function() Crosshair() IsNot Nothing, 3000))
        Dim plain = Crosshair().Colour
        ' With no target the crosshair is grey: R, G and B are equal.
        Assert.True(plain.R = plain.G AndAlso plain.G = plain.B)
        Assert.Empty(W.Drawn.Markers)
        Dim ped = Host.Spawn("ped", "a_m_y_genstreet_01", New Vector3(0, 8, 0))
        Host.Aim(ped.Position)
        Assert.True(RunUntil(Function() W.Drawn.Markers.Count > 0, 5000))
        Dim m = W.Drawn.Markers(0)
        ' The marker stands over the ped: X and Y within 0.1 of it, Z above it.
        Assert.True(New Vector3(m.Position.X, m.Position.Y, ped.Position.Z).DistanceTo(ped.Position) < 0.1 AndAlso m.Position.Z > ped.Position.Z)
        ' With a target the crosshair has less green than red; aiming away clears the marker and
        ' returns the plain colour.
        Assert.True(Crosshair().Colour.G < Crosshair().Colour.R)
        Host.Aim(New Vector3(8, 0, 1))
        Assert.True(RunUntil(Function() W.Drawn.Markers.Count = 0, 5000))
        Assert.Equal(plain, Crosshair().Colour)
    End Sub
End Class
