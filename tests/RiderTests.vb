Imports GTA.Math
Imports Hook
Imports Xunit

''' <summary>
''' Checks the shotgun's fire effects and the rider's health regain and spark effects after a
''' transform.
''' </summary>
Public Class RiderTests
    Inherits GameTest

    <Fact>
    Public Sub HellGunHasMuzzleFireAndSetsItsImpactPointsOnFire()
        Transform()
        Host.GiveWeapon("PumpShotgun")
        Dim gun = W.Data(W.Player.WeaponProp)
        ' The muzzle flame is matched by the bone index of gun_muzzle on the weapon prop.
        Assert.True(RunUntil(Function() LiveFx(Function(e) e.Entity = gun.Handle AndAlso e.Bone = gun.BoneIndex("gun_muzzle")).Any(), 2000))
        Dim target As New Vector3(0, 10, 0), decals = W.Decals.Count
        Host.Aim(target)
        Host.Hold(THelper.controls.INPUT_ATTACK, True)
        ' Decals already present are skipped, so only this shot's impact near the aim point
        ' counts.
        Assert.True(RunUntil(Function() W.Decals.Skip(decals).Any(Function(d) d.Position.DistanceTo(target) < 0.5), 2000))
        Host.Hold(THelper.controls.INPUT_ATTACK, False)
        Host.Run(400) ' the shot's tracer is gone by now; the impact fire stays
        ' The impact fire is a looped effect on another entity whose offset, turned into world
        ' space, lies within 0.5 of the aim point.
        Assert.True(LiveFx(Function(e) e.Entity <> gun.Handle AndAlso W.Data(e.Entity).ToWorld(e.Offset).DistanceTo(target) < 0.5).Any())
    End Sub

    <Fact>
    Public Sub RiderRegainsHealthAndSparksWhereHit()
        Transform()
        Dim p = W.Player, sparks = W.TriggeredEffects.Count
        ' The damage goes through the native call; the bone it records is where the sparks must be
        ' triggered.
        GTA.Native.Function.Call(GTA.Native.Hash.APPLY_DAMAGE_TO_PED, p.Handle, 60, False)
        Dim hurt = p.Health, bone = p.LastDamageBone
        Assert.True(hurt < p.MaxHealth)
        Assert.True(RunUntil(Function() W.TriggeredEffects.Skip(sparks).Any(Function(e) e.Entity = p.Handle AndAlso e.Bone = bone), 1000))
        Assert.True(RunUntil(Function() p.Health > hurt, 2000))
    End Sub
End Class
