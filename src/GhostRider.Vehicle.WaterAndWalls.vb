Partial Public Class GhostRider
    Inherits GTA.Script

    Partial Private Class TVehicleBackup
        Public veh As GTA.Vehicle

        Public tmpJetSki As GTA.Vehicle
        Private lean As Double

        Private frontDryTime As Date
        Public timerAccelerating As Date
        Public timerTurningLeft As Date
        Public timerTurningRight As Date
        Public timerBraking As Date
        Private wallNormal As GTA.Math.Vector3
        Public timerCheckingWall As Date
        Public timerInWall As Date
        Public timerPushAgainstWall As Date
        Private wallBumpTime As Date
        Private turboTime As Date

        Private Sub waterTick()
            If isBoat Then Exit Sub
            Dim driver As GTA.Ped = veh.GetPedOnSeat(GTA.VehicleSeat.Driver)
            If Not THelper.Exists(driver) Then
                removeCarrier()
                Exit Sub
            End If
            Dim pos As GTA.Math.Vector3 = veh.Position
            Dim probeResult As New GTA.Native.OutputArgument
            Dim waterFound As Boolean
            Dim inWater As Boolean = veh.IsInWater OrElse (THelper.Exists(tmpJetSki) AndAlso tmpJetSki.IsInWater())

            If inWater Then
                waterFound = True 'if the vehicle is not in the water, then the native will always return false
            Else
                ' The probe runs from 5 units above to 5 units below the vehicle.
                waterFound = GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.TEST_PROBE_AGAINST_WATER, New GTA.Native.InputArgument() {pos.X, pos.Y, pos.Z + 5, pos.X, pos.Y, pos.Z - 5, probeResult})
            End If
            If waterFound Then
                pos.Z = CSng(THelper.getWaterHeight(pos))
                ' The vehicle counts as on water when it or the carrier is in water, or when a
                ' surface was found above a point one unit below the vehicle. For example, a surface
                ' at Z 9.5 and a vehicle at Z 10 gives -0.5, which passes.
                If inWater OrElse (pos.Z - veh.Position.Z > -1 AndAlso pos.Z > -600) Then
                    lastWaterTime = Now
                End If
            End If

            ' lastWaterTime is refreshed only when water is found, so this 200 ms window keeps the side
            ' probes running briefly after the water is lost. The 100 ms window below controls the
            ' carrier itself, so the probes outlive it by about 100 ms.
            If (Now.Subtract(lastWaterTime)).TotalMilliseconds < 200 Then
                If Not veh.EngineRunning Then veh.EngineRunning = True

                Dim r As GTA.RaycastResult
                Dim flatDir As GTA.Math.Vector3 = THelper.RotationToDirection(veh.Rotation)
                flatDir.Z = 0
                ' Each later ray is cast only if the one before it missed, so at most one of the
                ' four flags is set. Any hit turns the carrier's collision on.
                r = GTA.World.Raycast(veh.Position, veh.Position + flatDir * 2.25F, GTA.IntersectOptions.Everything, veh)
                Dim hitFront As Boolean = r.DitHitAnything 'forward
                Dim hitBack As Boolean = False 'backward
                Dim hitLeft As Boolean = False 'left
                Dim hitRight As Boolean = False 'right
                If Not hitFront Then
                    r = GTA.World.Raycast(veh.Position, veh.Position + flatDir * -2.25F, GTA.IntersectOptions.Everything, veh)
                    hitBack = r.DitHitAnything
                End If
                If Not hitBack Then
                    r = GTA.World.Raycast(veh.Position, veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeLeft * 1.25F), GTA.IntersectOptions.Everything, veh)
                    hitLeft = r.DitHitAnything
                End If
                If Not hitLeft Then
                    r = GTA.World.Raycast(veh.Position, veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeRight * 1.25F), GTA.IntersectOptions.Everything, veh)
                    hitRight = r.DitHitAnything
                End If

                If hitFront OrElse hitBack OrElse hitLeft OrElse hitRight Then
                    ' sideCollision mirrors the carrier's collision state, so setCollision is called only
                    ' when that state changes.
                    If Not sideCollision Then
                        sideCollision = True
                        THelper.setCollision(tmpJetSki, True, True)
                    End If
                Else
                    If sideCollision Then
                        sideCollision = False
                        THelper.setCollision(tmpJetSki, False, True)
                    End If
                End If
            End If

            If (Now.Subtract(lastWaterTime)).TotalMilliseconds < 100 Then
                If Not THelper.Exists(tmpJetSki) Then
                    ' A new carrier is only created on this tick. It is attached on a later tick,
                    ' and only while water is still being found.
                    tmpJetSki = GTA.World.CreateVehicle(GTA.Native.VehicleHash.Seashark, THelper.getCreationPos(15, 15))
                Else
                    If Not veh.IsAttachedTo(tmpJetSki) Then
                        tmpJetSki.IsVisible = False
                        THelper.setCollision(veh, False, True)
                        'when attaching, we need to make sure that both entities have a model
                        'the model isn't simply loaded, but if it must also be in "memory" (Create() called)
                        'that's why when using attachment, models are created with random positions rather than being
                        'actually invisible and placed at v3zero (which has a slight performance increase on this call)
                        tmpJetSki.AttachTo(veh, 0)
                        ' This gives one frame between attaching and detaching the carrier.
                        GTA.Script.Wait(0)
                        tmpJetSki.Detach()
                        ' lean goes into the second rotation component, so changing lean tilts the
                        ' vehicle on the carrier.
                        veh.AttachTo(tmpJetSki, 0, New GTA.Math.Vector3(0, 0, 0.15F), New GTA.Math.Vector3(4, CSng(lean), 0))
                        THelper.setCollision(veh, True, True)

                        If veh.Model.IsBicycle OrElse veh.Model.IsBike OrElse veh.Model.IsQuadbike Then
                            ' maxLean caps how far lean can go in either direction.
                            maxLean = 40
                        Else
                            maxLean = 10
                        End If
                        tmpJetSki.PrimaryColor = 120
                        tmpJetSki.SecondaryColor = 120
                        tmpJetSki.ClearCustomPrimaryColor()
                        tmpJetSki.ClearCustomSecondaryColor()
                        THelper.setEntityProofs(tmpJetSki, True, True, True, True, True, False, False, False)
                        tmpJetSki.IsInvincible = True

                        ' Collision was just set up, so this stops the check below from setting it
                        ' again on this tick.
                        frontCollision = True
                    End If

                    Dim frontPos As GTA.Math.Vector3 = veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeFront * 1.5F)
                    Dim frontInWater As Boolean = GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.TEST_PROBE_AGAINST_WATER, New GTA.Native.InputArgument() {
                                                                           frontPos.X, frontPos.Y, frontPos.Z + 1,
                                                                           frontPos.X, frontPos.Y, frontPos.Z - 5, probeResult})
                    ' frontDryTime is refreshed whenever the front probe finds no water. Carrier
                    ' collision stays on while that holds and for one second after the front is
                    ' back over water.
                    If Not frontInWater Then frontDryTime = Now
                    If (Now.Subtract(frontDryTime)).TotalMilliseconds < 1000 Then
                        'jetski front bumper is still in water, add collision to the jetski
                        If Not frontCollision Then
                            frontCollision = True
                            THelper.setCollision(tmpJetSki, True, True)
                        End If
                    ElseIf frontCollision Then
                        frontCollision = False
                        THelper.setCollision(tmpJetSki, False, True)
                        sideCollision = False 'need to turn right back to False here, or the collision won't be re-activated imediatly
                    End If
                    tmpJetSki.IsVisible = False
                    veh.IsVisible = True

                    ' Once no turn has been made for 100 ms, lean shrinks by 10% each tick and snaps
                    ' to zero below 0.1. For example, 10 becomes 9, then 8.1. The vehicle is
                    ' re-attached with the new tilt every tick until lean reaches zero.
                    If lean <> 0 Then
                        If (Now.Subtract(lastTurnTime)).TotalMilliseconds > 100 Then
                            lean *= 0.9
                            If Math.Abs(lean) < 0.1 Then lean = 0
                        End If
                        veh.AttachTo(tmpJetSki, 0, New GTA.Math.Vector3(0, 0, 0.2F), New GTA.Math.Vector3(4, CSng(lean), 0))
                    End If

                    ' turnForce only decays while above 0.1, so after the first turn it settles near 0.1
                    ' rather than zero.
                    If turnForce > 0.1 Then
                        If (Now.Subtract(lastTurnTime)).TotalMilliseconds > 100 OrElse Not tmpJetSki.IsInWater Then
                            'when decelerating, the de-acceleration factor is only applied when the boat isn't accelerating at the same time
                            turnForce *= 0.97
                        End If
                    End If

                    Dim applyTask As Boolean = False
                    Dim tempAction As THelper.vehTempAction = THelper.vehTempAction.accelerate_fast
                    Dim turnFactor As Double = 1
                    ' Out of water the turning force drops to 7.5%.
                    If Not tmpJetSki.IsInWater Then
                        turnFactor = 0.075
                    End If

                    If (Now.Subtract(timerTurningLeft)).TotalMilliseconds < 50 Then
                        ' turnForce scales the turning force. Starting from 0, it needs 40 turning ticks
                        ' at 0.025 each to reach the cap of 1.
                        tmpJetSki.ApplyForce(THelper.RotationToDirection(tmpJetSki.Rotation) * 0.01F, GTA.Math.Vector3.WorldEast * 20.0F * CSng(turnFactor) * CSng(turnForce))
                        turnForce += 0.025
                        If turnForce > 1 Then turnForce = 1
                        ' When the lean points the other way, it first drops by an extra 1, so
                        ' reversing is twice as fast. For example, lean 5 becomes 3. The second step
                        ' stops at -maxLean.
                        If lean > 0 Then lean -= 1
                        If lean > -1 * maxLean Then lean -= 1
                        lastTurnTime = Now
                        applyTask = True
                    ElseIf (Now.Subtract(timerTurningRight)).TotalMilliseconds < 50 Then
                        tmpJetSki.ApplyForce(THelper.RotationToDirection(tmpJetSki.Rotation) * 0.01F, GTA.Math.Vector3.WorldEast * -20.0F * CSng(turnFactor) * CSng(turnForce))
                        turnForce += 0.025
                        If turnForce > 1 Then turnForce = 1
                        If lean < 0 Then lean += 1
                        If lean < maxLean Then lean += 1
                        lastTurnTime = Now
                        applyTask = True
                    End If

                    ' Accelerating takes priority over braking.
                    If (Now.Subtract(timerAccelerating)).TotalMilliseconds < 200 Then
                        tmpJetSki.ApplyForce(THelper.RotationToDirection(tmpJetSki.Rotation) * 0.3F)
                        applyTask = True
                        tempAction = THelper.vehTempAction.accelerate_neutral
                    ElseIf (Now.Subtract(timerBraking)).TotalMilliseconds < 200 Then
                        ' Braking keeps 98% of the speed each tick and stops acting below speed 1,
                        ' so this path never brings the carrier fully to rest.
                        If tmpJetSki.Velocity.Length() > 1 Then
                            tmpJetSki.Velocity *= 0.98F
                        End If
                    End If

                    If applyTask Then
                        ' The driver task lasts 100 ms and is reissued at most once every 100 ms.
                        If (Now.Subtract(lastDriverTask)).TotalMilliseconds > 100 Then
                            lastDriverTask = Now
                            driver.AlwaysKeepTask = True
                            THelper.taskVehTempAction(driver, veh, tempAction, 100)
                        End If
                    End If
                End If
            Else
                ' Reached when there is no driver, or when water was last seen more than 100 ms
                ' ago.
                removeCarrier()
            End If
        End Sub
        Private Sub wallTick()
            ' The vehicle stays in wall mode for one second after timerInWall was last refreshed.
            inWallMode = (Now.Subtract(timerInWall)).TotalMilliseconds < 1000
            Dim driver As GTA.Ped = veh.GetPedOnSeat(GTA.VehicleSeat.Driver)
            If Not THelper.Exists(driver) Then Exit Sub

            If Not inWallMode Then
                ' Checks for something 0.5 to 1.5 units above the driver. The native gets 0 on a
                ' hit and 1 otherwise. In wall mode it always gets 1.
                Dim r As GTA.RaycastResult = GTA.World.Raycast(driver.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeTop * 0.5F), driver.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeTop * 1.5F), GTA.IntersectOptions.Everything, driver)
                If r.DitHitAnything Then
                    GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, New GTA.Native.InputArgument() {driver, 0})
                Else
                    GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, New GTA.Native.InputArgument() {driver, 1})
                End If
            End If

            If inWallMode Then
                GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, New GTA.Native.InputArgument() {driver, 1})
                'detect first if there's a wall in front
                Dim r, r2 As GTA.RaycastResult
                r = GTA.World.Raycast(veh.Position, veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeBottom * 2.0F), GTA.IntersectOptions.Everything, veh)
                If r.DitHitAnything Then
                    'we hit a wall but could be the floor or the stairs, so get the "outer" normal (0.5 and 1.5)
                    wallNormal = r.SurfaceNormal * -1.0F
                End If
                Dim hitBelow As Boolean = False
                r2 = GTA.World.Raycast(veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeTop * 0.5F), veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeBottom * 1.5F), GTA.IntersectOptions.Everything, veh)
                hitBelow = r2.DitHitAnything
                Dim targetForwardDirection As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeBottom) - veh.Position)
                ' This is the Z part of the vehicle's downward unit vector. It is -1 when upright,
                ' about 0 on a vertical wall, and +1 upside down. Above 0.5 means more than 120°
                ' from upright.
                Dim downZ As Double = targetForwardDirection.Z
                ' Wall mode is kept alive only while the vehicle is grounded and either pitched
                ' past 45° or tilted past that 120°.
                If veh.IsOnAllWheels OrElse hitBelow Then
                    If Math.Abs(veh.Rotation.X) > 45 OrElse downZ > 0.5 Then
                        'when in the wall, if on its wheels, reset the "in wall timer"
                        timerInWall = Now
                        timerPushAgainstWall = Now
                    End If
                End If
                If (Now.Subtract(timerPushAgainstWall)).TotalMilliseconds < 100 Then
                    Dim movForce As GTA.Math.Vector3

                    ' Every tick in wall mode adds 0.5 velocity toward the vehicle's underside,
                    ' pressing it into the surface.
                    movForce = GTA.Math.Vector3.Normalize(veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeBottom) - veh.Position)
                    veh.Velocity += movForce * 0.5F
                    If (Now.Subtract(timerAccelerating)).TotalMilliseconds < 200 Then
                        movForce = GTA.Math.Vector3.Normalize(veh.GetOffsetInWorldCoords(GTA.Math.Vector3.RelativeFront + GTA.Math.Vector3.RelativeTop * 0.25F) - veh.Position)
                        veh.Velocity += movForce * 0.3F
                        Dim heightFactor As Double = 1
                        ' Vehicles that are not bikes get double the upward force.
                        If Not veh.Model.IsBike Then
                            'the way it works fine for the bike, but not the quadbike (might be erroneous to think that it does)
                            heightFactor = 2
                        End If
                        veh.ApplyForce(GTA.Math.Vector3.WorldUp * 0.1F, GTA.Math.Vector3.WorldNorth * 1.2F * CSng(heightFactor))
                    ElseIf (Now.Subtract(timerBraking)).TotalMilliseconds < 200 Then
                        ' Braking halves the speed each tick.
                        veh.Velocity *= 0.5F
                    End If
                End If
            Else
                ' Steep pitch on all wheels enters wall mode directly and clears wallNormal.
                If Math.Abs(veh.Rotation.X) > 70 AndAlso veh.IsOnAllWheels Then
                    timerInWall = Now
                    wallNormal = GTA.Math.Vector3.Zero
                    timerPushAgainstWall = Now
                ElseIf (Now.Subtract(timerCheckingWall)).TotalMilliseconds < 500 Then
                    ' If neither bone exists, the index stays -1.
                    Dim bone As Integer = THelper.getEntityBoneIndexByName(veh, "bumper_f")
                    If bone = -1 Then bone = THelper.getEntityBoneIndexByName(veh, "wheel_lf")
                    Dim dir As GTA.Math.Vector3 = THelper.RotationToDirection(veh.Rotation)
                    Dim bcoord As GTA.Math.Vector3 = veh.GetBoneCoord(bone)
                    Dim r As GTA.RaycastResult

                    r = GTA.World.Raycast(bcoord, bcoord + dir * 1.5F, GTA.IntersectOptions.Everything, veh)
                    If r.DitHitAnything Then
                        ' A second ray one unit higher must also hit within 1.5 units, so only a
                        ' surface at least that tall counts as a wall.
                        r = GTA.World.Raycast(bcoord + GTA.Math.Vector3.WorldUp, bcoord + GTA.Math.Vector3.WorldUp + dir * 1.5F, GTA.IntersectOptions.Everything, veh)
                        If r.DitHitAnything Then
                            timerInWall = Now
                            'the objective is to find the "outside" normal, but hits will return the inside one
                            wallNormal = r.SurfaceNormal * -1.0F
                            timerPushAgainstWall = Now
                        End If
                    Else
                        dir = THelper.RotationToDirection(veh.Rotation)
                        dir.Z = 0
                        ' Casts from the rear-left wheel to a point one unit ahead of centre,
                        ' level with the ground.
                        r = GTA.World.Raycast(THelper.getEntityBoneCoord(veh, "wheel_lr"), veh.Position + dir, GTA.IntersectOptions.Everything, veh)
                        If r.DitHitAnything Then
                            wallBumpTime = Now
                        End If
                    End If
                End If
            End If

            ' For 500 ms after that hit, a slow vehicle below speed 4 is pushed forward and up.
            If (Now.Subtract(wallBumpTime)).TotalMilliseconds < 500 Then
                If veh.Velocity.Length() < 4 Then
                    Dim flatDir As GTA.Math.Vector3 = THelper.RotationToDirection(veh.Rotation)
                    flatDir.Z = 0
                    veh.ApplyForce(flatDir + GTA.Math.Vector3.WorldUp)
                End If
            End If
        End Sub


        Private Sub drawBoneLight(ByVal boneName As String)
            If THelper.getEntityBoneIndexByName(veh, boneName) > -1 Then
                Dim v As GTA.Math.Vector3 = THelper.getEntityBoneCoord(veh, boneName)
                ' Drawn only if the bone exists. The first light's range varies between 5 and 7
                ' each call.
                GTA.World.DrawLightWithRange(v, System.Drawing.Color.FromArgb(255, 255, 150, 50), 1, CSng(5 + GhostRider.rnd.NextDouble() * 2))
                GTA.World.DrawLightWithRange(v, System.Drawing.Color.FromArgb(255, 255, 150, 50), 0.25F, 200)
            End If
        End Sub

        Public Sub remove()
            If THelper.Exists(tmpJetSki) Then
                ' The vehicle is detached before the carrier is deleted.
                veh.Detach()
                tmpJetSki.Delete()
                tmpJetSki = Nothing
            End If

            If THelper.Exists(veh) Then
                THelper.setEntityProofs(veh, False, False, False, False, False, False, False, False)
                GTA.Native.Function.Call(GTA.Native.Hash.MODIFY_VEHICLE_TOP_SPEED, New GTA.Native.InputArgument() {veh, 1.0})
                GTA.Native.Function.Call(GTA.Native.Hash.SET_VEHICLE_CHEAT_POWER_INCREASE, New GTA.Native.InputArgument() {veh, 1.0})
            End If

            ' Effect handles use -1 as "none". Stopped handles are reset to -1 so a second call
            ' skips them.
            If wheelFx.Count > 0 Then
                For Each int_fx_handle As Integer In wheelFx
                    If int_fx_handle <> -1 Then THelper.ptfx_stop(int_fx_handle)
                Next
                wheelFx.Clear()
            End If
            If kr <> -1 Then
                THelper.ptfx_stop(kr)
                kr = -1
            End If
            If ks <> -1 Then
                THelper.ptfx_stop(ks)
                ks = -1
            End If
            GTA.Native.Function.Call(GTA.Native.Hash.STOP_ENTITY_FIRE, New GTA.Native.InputArgument() {veh})
        End Sub

        Public Sub startTurbo()
            ' Only acts within 200 ms of the last acceleration input.
            If (Now.Subtract(timerAccelerating)).TotalMilliseconds < 200 Then
                Dim onSurface As Boolean = veh.IsOnAllWheels
                If Not onSurface Then
                    Dim wheelPos As GTA.Math.Vector3 = THelper.getEntityBoneCoord(veh, "wheel_lr")
                    Dim probeOut As GTA.Native.OutputArgument = New GTA.Native.OutputArgument
                    ' When not on all wheels, turboTime is still refreshed if there is water from 1 above
                    ' to 0.5 below the rear-left wheel. Failing that, map geometry within 0.4
                    ' below the wheel also counts.
                    onSurface = GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.TEST_PROBE_AGAINST_WATER, New GTA.Native.InputArgument() {wheelPos.X, wheelPos.Y, wheelPos.Z + 1, wheelPos.X, wheelPos.Y, wheelPos.Z - 0.5, probeOut})
                End If
                If onSurface Then
                    turboTime = Now
                Else
                    Dim wheelPos As GTA.Math.Vector3 = THelper.getEntityBoneCoord(veh, "wheel_lr")
                    Dim r As GTA.RaycastResult = GTA.World.Raycast(wheelPos, wheelPos + GTA.Math.Vector3.WorldDown * 0.4F, GTA.IntersectOptions.Map)
                    If r.DitHitAnything Then
                        turboTime = Now
                    End If
                End If
            End If
        End Sub
        Public Sub stopTurbo()
            ' Effect handles are cleared so a repeated call stops nothing twice.
            turboOn = False
            If turboFx.Count > 0 Then
                For Each int_fx_handle As Integer In turboFx
                    If int_fx_handle <> -1 Then THelper.ptfx_stop(int_fx_handle)
                Next
                turboFx.Clear()
            End If
            If turboFlameFx <> -1 Then
                THelper.ptfx_stop(turboFlameFx)
                turboFlameFx = -1
            End If
        End Sub

    End Class

End Class
