Imports GTA.Math
Imports Hook
Imports Xunit

Public Class AttackRulesTests
    Inherits AttackTest

    <Fact>
    Public Sub FireballChargeStopsAtItsCapAndGroundFiresPast50GoOldestFirstOnePerTick()
        Rider(0)
        For i = 0 To 59
            Spawn("prop", "prop_box_wood02a", (i Mod 6) * 0.25F - 0.6F, 10 + (i \ 6) * 0.25F)
        Next
        Host.Aim(New Vector3(0, 10, 0.25F))
        Assert.True(RunUntil(Function() W.Drawn.Markers.Count > 0, 3000))
        Dim ball = W.Entities.Single(Function(e) e.AttachedTo = W.Player.Handle AndAlso e.AttachBone = CInt(GTA.Bone.SKEL_R_Hand))

        ' The charge shows in the size of the trail on the hand: it grows, then stops growing.
        Host.Hold(Attack, True)
        Host.Run(300)
        Dim trail = Fx(ball, "ent_ray_paleto_gas_debris_trails").Single(), first = trail.Scale, was = 0F
        Dim until = Date.Now.AddSeconds(15)
        Do
            was = trail.Scale
            Host.Run(300)
        Loop While trail.Scale <> was AndAlso Date.Now < until
        Assert.True(trail.Scale > first)
        Host.Run(500)
        Assert.Equal(was, trail.Scale)

        ' The blast lights a ground fire under every prop: far more than 50 at once.
        Host.Hold(Attack, False)
        For i = 1 To 300
            If W.Explosions.Count > 0 Then Exit For
            Host.Run(1)
        Next
        Dim burning = Function() W.Fires.Where(Function(f) Not f.Removed).Count()
        Dim lit = burning()
        Assert.True(lit > 52)
        ' One goes a tick (more when the list still holds older ones): not all at once, and none below 50.
        Dim ticks = 0
        While burning() > 50 AndAlso ticks < 500
            Host.Run(1)
            ticks += 1
        End While
        Assert.InRange(ticks, lit - 50, 499)
        Frames(10)
        Assert.Equal(50, burning())
        Assert.Equal(W.Fires.OrderBy(Function(f) f.Id).Take(lit - 50).Select(Function(f) f.Id), W.Fires.Where(Function(f) f.Removed).Select(Function(f) f.Id).OrderBy(Function(i) i))
    End Sub

    <Fact>
    Public Sub PenanceStareChargesTwiceAsFastAboveAThirdOfItsLevel()
        Rider(2)
        Target(0, 6)
        ' The target marker turns from orange to red in bands as the stare charges: the frames the
        ' colour changes at (the first when charging starts).
        Dim changes As New List(Of Integer)
        Dim band = 0, n = 0
        Host.Hold(Attack, True)
        While changes.Count < 3 AndAlso n < 500
            Host.Run(1)
            n += 1
            Dim m = W.Drawn.Markers.FirstOrDefault()
            If m IsNot Nothing AndAlso m.Colour.G <> band Then band = m.Colour.G : changes.Add(n)
        End While
        Host.Hold(Attack, False)
        Assert.Equal(3, changes.Count)
        ' The first band is charged partly at the slow step, the second wholly at the fast one.
        Dim first = changes(1) - changes(0), second = changes(2) - changes(1)
        Assert.InRange(second, first * 0.8, first * 1.5)
    End Sub

    <Fact>
    Public Sub TemporaryEffectsKeepTheNewest50()
        Dim p = Host.Spawn("prop", "prop_box_wood02a", New Vector3(0, 5, 0))
        Dim made = Enumerable.Range(0, 51).Select(Function(i) New GhostRider.TTempPTFX(THelper.ptfx_startOnEntity(p, "ent_amb_fire_ring", "core", Vector3.Zero, Vector3.Zero, 1), p)).ToList()
        Assert.Equal({made(0).fxid}, W.LoopedEffects.Where(Function(x) x.Stopped).Select(Function(x) x.Handle))
    End Sub
End Class
