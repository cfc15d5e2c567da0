Imports GTA.Math
Imports Hook
Imports Xunit

Public Class VehicleTests
    Inherits GameTest

    ''' <summary>
    ''' The controls are kept as Integers for Host.Hold.
    ''' </summary>
    Private Shared ReadOnly Accel As Integer = THelper.controls.INPUT_VEH_ACCELERATE, Brake As Integer = THelper.controls.INPUT_VEH_BRAKE,
        Turbo As Integer = THelper.controls.INPUT_CHARACTER_WHEEL, WallKey As Integer = THelper.controls.INPUT_VEH_SUB_DESCEND

    ''' <summary>The player into a vehicle spawned at pos; returns once the vehicle has its wheel flames.</summary>
    Private Function Ride(model As String, pos As Vector3) As EntityData
        Dim v = W.Data(Host.Spawn("vehicle", model, pos).Handle)
        Assert.True(Host.Enter())
        ' Only the rear-left wheel is waited for; the proofs test checks all four.
        Assert.True(RunUntil(Function() WheelFx(v, "wheel_lr").Any(), 3000))
        Return v
    End Function

    Private Function WheelFx(v As EntityData, bone As String) As IEnumerable(Of Effect)
        Return LiveFx(Function(e) e.Entity = v.Handle AndAlso e.Bone = v.BoneIndex(bone))
    End Function

    Private Function Speed(v As EntityData) As Single
        Return v.Velocity.Length()
    End Function

    ''' <summary>Holds the control (0: none) until done (at most 3 s); the distance d travelled meanwhile.</summary>
    Private Function Travel(d As EntityData, control As Integer, done As Func(Of Boolean)) As Single
        Dim dist = 0F, pos = d.Position
        If control <> 0 Then Host.Hold(control, True)
        Assert.True(RunUntil(Function()
                                 ' Step lengths are summed each frame, so the result is the path
                                 ' length, not the straight-line displacement.
                                 dist += d.Position.DistanceTo(pos) : pos = d.Position
                                 Return done()
                             End Function, 3000))
        If control <> 0 Then Host.Hold(control, False)
        Return dist
    End Function

    ''' <summary>The speed d loses per metre over 400 ms with the control (0: none) held.</summary>
    Private Function LossPerMetre(d As EntityData, control As Integer) As Single
        Dim v0 = Speed(d), t = Date.Now.AddMilliseconds(400)
        Dim dist = Travel(d, control, Function() Date.Now > t)
        ' For example, speed falling from 10 to 8 m/s over 4 m gives 0.5 per metre.
        Return (v0 - Speed(d)) / dist
    End Function

    <Fact>
    Public Sub HellVehicleFlamesProofsRepairAndDropsFires()
        Transform()
        Host.GiveWeapon("PumpShotgun")
        Dim v = Ride("sultan", New Vector3(0, 4, 0))
        For Each b In {"wheel_lf", "wheel_rf", "wheel_lr", "wheel_rr"}
            Assert.NotEmpty(WheelFx(v, b))
        Next
        ' While the rider is inside, the vehicle is bullet, fire and explosion proof, and the
        ' player's weapon is set to unarmed.
        Assert.True(v.BulletProof AndAlso v.FireProof AndAlso v.ExplosionProof)
        Assert.Equal(CInt(GTA.Native.WeaponHash.Unarmed), W.Player.Weapon)
        ' Both are lowered to 400, so a repair shows as a rise above it within 2 s.
        v.Health = 400 : v.EngineHealth = 400
        Assert.True(RunUntil(Function() v.Health > 400 AndAlso v.EngineHealth > 400, 2000))
        Dim before = W.Fires.Count
        Host.Hold(Accel, True)
        Assert.True(RunUntil(Function() W.Fires.Count >= before + 4, 3000))
        Host.Hold(Accel, False)
        ' The vehicle moves toward +Y here, so fires dropped behind it have a smaller Y.
        Assert.All(W.Fires.Skip(before), Sub(f) Assert.True(f.Position.Y < v.Position.Y))
        ' The aim point is 12 m ahead at ground level, since the vehicle's own height is
        ' subtracted.
        Host.Aim(v.Position + New Vector3(0, 12, -v.Position.Z))
        Host.Press(THelper.controls.INPUT_VEH_ATTACK, 800)
        Assert.True(RunUntil(Function() W.Explosions.Any(), 3000))
        ' The attack's explosion leaves the player in the vehicle.
        Assert.Equal(v.Handle, W.Player.InVehicle)
    End Sub

    <Fact>
    Public Sub TurboKicksWithFlamesAndBrakeSlowsBeyondTheVehiclesOwn()
        Transform()
        Dim v = Ride("daemon", New Vector3(0, 4, 0))
        Host.Hold(Accel, True)
        ' The vehicle is moving above 8 m/s before turbo, so the kick is measured from speed.
        Assert.True(RunUntil(Function() Speed(v) > 8, 3000))
        Dim fx = W.LoopedEffects.Count, kick = 0F, last = Speed(v)
        Dim turboFx = Function() W.LoopedEffects.Skip(fx).Where(Function(e) e.Entity = v.Handle)
        Host.Hold(Turbo, True)
        Assert.True(RunUntil(Function()
                                 ' The kick is the largest one-frame speed rise while waiting for
                                 ' two new running effects on the vehicle; for example, 9 to 15
                                 ' m/s gives 6, passing the check of 5.
                                 kick = Math.Max(kick, Speed(v) - last) : last = Speed(v)
                                 Return turboFx().Count(Function(e) Not e.Stopped) >= 2
                             End Function, 2000))
        Assert.True(kick > 5, "speed kick " & kick)
        Host.Hold(Turbo, False)
        ' Turbo effects are counted only from those started after fx, and they must all stop once
        ' turbo is released.
        Assert.True(RunUntil(Function() turboFx().All(Function(e) e.Stopped), 2000))
        Host.Hold(Accel, False)
        ' Braking from v0 to v1 over dist: the mean deceleration, against the stand-in's own brake of 20 m/s2.
        Dim v0 = Speed(v), dist = Travel(v, Brake, Function() Speed(v) < v0 / 2)
        ' From v1² = v0² − 2·a·d, so a = (v0² − v1²)/(2d); for example, 20 to 10 m/s over 6 m
        ' gives (400 − 100)/12 = 25, above 22.
        Dim decel = (v0 * v0 - Speed(v) ^ 2) / (2 * dist)
        Assert.True(decel > 22, "deceleration " & decel)
    End Sub

    <Fact>
    Public Sub WallControlAtAWallEntersWallMode()
        Transform()
        Dim v = Ride("daemon", New Vector3(0, 4, 0))
        ' The container at Y 12 stops the vehicle. Past Y 6 and below 0.5 m/s, the vehicle is
        ' pressed against it.
        Host.Spawn("prop", "prop_container_01a", New Vector3(0, 12, 0))
        Host.Hold(Accel, True)
        Assert.True(RunUntil(Function() v.Position.Y > 6 AndAlso Speed(v) < 0.5, 4000))
        Dim normal = v.TopSpeedModifier
        Host.Run(300)
        ' Pressing against the wall alone leaves the top speed modifier unchanged; only the wall
        ' control raises it, and releasing it brings the modifier back.
        Assert.Equal(normal, v.TopSpeedModifier)
        Host.Hold(WallKey, True)
        Assert.True(RunUntil(Function() v.TopSpeedModifier > normal, 2000))
        Host.Hold(WallKey, False)
        Assert.True(RunUntil(Function() v.TopSpeedModifier = normal, 3000))
    End Sub

    <Fact>
    Public Sub OnWaterTheVehicleRidesAHiddenCarrierThatTurnsAcceleratesAndBrakes()
        Transform()
        Dim v = Ride("daemon", New Vector3(0, 4, 0))
        Host.SetWater(True)
        ' Held 3 m above the water, as on a bridge, it drives on its own wheels.
        Dim bridge = Date.Now.AddMilliseconds(600)
        RunUntil(Function()
                     ' Pinned every frame for 600 ms, 3 m up and with no velocity, the vehicle
                     ' stays unattached; released, it drops to the water and gets attached.
                     v.Position = New Vector3(0, 4, 3) : v.Velocity = Vector3.Zero
                     Return Date.Now > bridge
                 End Function, 1000)
        Assert.Equal(0, v.AttachedTo)
        Assert.True(RunUntil(Function() v.AttachedTo <> 0, 3000))
        Dim ski = W.Data(v.AttachedTo)
        ' The carrier is a hidden seashark that the vehicle is attached to, and it is the carrier
        ' that moves.
        Assert.Equal("seashark", ski.Model.Name)
        Assert.False(ski.Visible)
        Host.Hold(Accel, True)
        Assert.True(RunUntil(Function() ski.Velocity.Y > 5, 3000))
        Host.Hold(Accel, False)
        Host.Run(250)
        ' Coasting uses no control (0) and braking holds Brake, each over 400 ms; braking must
        ' lose more than 1.3 times as much speed per metre.
        Dim coast = LossPerMetre(ski, 0), braked = LossPerMetre(ski, Brake)
        Assert.True(braked > 1.3 * coast, String.Format("speed lost per metre: braking {0}, coasting {1}", braked, coast))
        Host.Hold(THelper.controls.INPUT_VEH_MOVE_LEFT_ONLY, True)
        ' Steering shows as the attach rotation's Y: negative for left, positive for right.
        Assert.True(RunUntil(Function() v.AttachRotation.Y < 0, 2000))
        Host.Hold(THelper.controls.INPUT_VEH_MOVE_LEFT_ONLY, False)
        Host.Hold(THelper.controls.INPUT_VEH_MOVE_RIGHT_ONLY, True)
        Assert.True(RunUntil(Function() v.AttachRotation.Y > 0, 2000))
        Host.Hold(THelper.controls.INPUT_VEH_MOVE_RIGHT_ONLY, False)
        Assert.Equal(v.AttachedTo, ski.Handle)
        Host.SetWater(False)
        ' Turning the water off detaches the vehicle and deletes the carrier.
        Assert.True(RunUntil(Function() v.AttachedTo = 0 AndAlso Not ski.Exists, 2000))
    End Sub

    <Fact>
    Public Sub HardLandingBlastsAndRammingThrowsAndHurts()
        Dim landing As New Vector3(0, 10, 0)
        Transform()
        Dim v = Ride("daemon", landing)
        ' Dropped 8 m onto the landing point, it must set off at least two explosions, all within
        ' 2 m of that point.
        v.Position = New Vector3(0, 10, 8)
        Assert.True(RunUntil(Function() W.Explosions.Count >= 2, 3000))
        Assert.All(W.Explosions, Sub(e) Assert.True(e.Position.DistanceTo(landing) < 2))
        ' A fire is left on the ground: a looped effect on some other entity within 1.5 m of the
        ' landing point.
        Assert.NotEmpty(LiveFx(Function(e) e.Entity <> v.Handle AndAlso e.Entity <> W.Player.Handle AndAlso
                            W.Data(e.Entity).ToWorld(e.Offset).DistanceTo(landing) < 1.5))
        Dim ped = W.Data(Host.Spawn("ped", "a_m_y_genstreet_01", New Vector3(0.5F, 40, 0)).Handle)
        ' The ped is 40 m ahead, 0.5 m off the line, and the vehicle is given 33 m/s toward it
        ' with accelerate held.
        v.Velocity = New Vector3(0, 33, 0)
        Host.Hold(Accel, True)
        ' Above speed 15 the rider's spine flame is the smaller one.
        Assert.True(RunUntil(Function() Speed(v) > 15 AndAlso LiveFx(Function(e) e.Entity = W.Player.Handle AndAlso e.Fx = "fire_wrecked_car_vent").Any(Function(e) e.Scale < 0.5), 1000))
        ' The ram throws the ped at least 0.5 m above its resting height and takes health.
        Assert.True(RunUntil(Function() ped.Position.Z > ped.RestHeight + 0.5, 3000))
        Assert.True(ped.Health < ped.MaxHealth)
    End Sub
End Class
