' Implements a charged fireball, timed world fires, self-expiring particle effects and per-tick
' care of the rider's vehicle. A TFireball's invisible prop rides on the user, gains attackForce
' from repeated startAttack calls, is launched by shoot and is flown by tick, which ends each
' flight by throwing and scales the impact by the stored charge. TTempPTFX and TTempFx add
' themselves to tmpEff and tempFx and remove themselves when stopped, while TEffect fires are put
' into effects by whoever creates them. TVehicleBackup prepares the vehicle once, then its tick
' drops fires, repairs and runs its sub-steps. mGhostRiderPedModelTimer spaces out the periodic
' checks.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Partial Public Class GhostRider
    Inherits Script

    Partial Private Class TGhostRider
        Partial Friend Class TFireball
            ''' <summary>
            ''' Builds the fireball holder: an invisible, invincible, fully proofed prop with no
            ''' collision against the user or the user's vehicle. In a vehicle it is attached to the
            ''' user at half the vehicle model's length ahead, so it sits near the front. On foot it
            ''' goes to the right-hand bone. If the prop cannot be created, Exists(objAux) is false,
            ''' all setup is skipped and a later shoot throws. Effect handles start at -1, meaning
            ''' not started.
            ''' </summary>
            Public Sub New(pUser As Ped)
                objAux = Nothing
                released = False
                target = Nothing
                fireFx = -1
                trailFx = -1
                ringFx = -1
                attackForce = 0
                ' Because startAttack adds 2 per call, a full charge of 500 takes 250 calls.
                maxAttackForce = 500

                firstPush = True

                user = pUser

                objAux = World.CreateProp(THOR_LightObj, getCreationPos(15, 15), False, False)

                If Exists(objAux) Then
                    Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, objAux, user, False)

                    If Exists(user.CurrentVehicle) Then
                        objAux.AttachTo(user, 0, Vector3.RelativeFront * user.CurrentVehicle.Model.GetDimensions().Y * 0.5F, Vector3.Zero)
                        Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, objAux, user.CurrentVehicle, False)
                    Else
                        objAux.AttachTo(user, user.GetBoneIndex(Bone.SKEL_R_Hand), New Vector3(0.08F, 0.02F, -0.02F), Vector3.Zero)
                    End If

                    objAux.IsVisible = False

                    setEntityProofs(objAux, True, True, True, True, True, True, True, True)
                    objAux.IsInvincible = True
                End If
            End Sub
            ''' <summary>
            ''' Called repeatedly while charging. Each call adds 2 to attackForce until it reaches
            ''' 500. The trail scale follows 0.15 + 0.35 * attackForce / 250, so it is 0.5 at a
            ''' charge of 250 and 0.85 at full charge.
            ''' </summary>
            Public Sub startAttack()
                ' Only trailFx is checked, so all three effects start together on the first call and
                ' are reused while charging.
                If trailFx = -1 Then
                    fireFx = ptfx_startOnEntity(objAux, "scr_ojdg4_train_fire", "scr_oddjobtraffickingair", Vector3.Zero, Vector3.Zero, 0.075)
                    trailFx = ptfx_startOnEntity(objAux, "ent_ray_paleto_gas_debris_trails", "des_gas_station", Vector3.Zero, Vector3.Zero, 0.35)
                    ringFx = ptfx_startOnEntity(objAux, "ent_amb_fire_ring", "core", Vector3.Zero, Vector3.Zero, 0.001)

                    ptfx_setAlpha(fireFx, 10.15)
                    ptfx_setAlpha(trailFx, 0.15)
                End If

                If attackForce < maxAttackForce Then
                    attackForce += 2

                    ptfx_setScale(trailFx, 0.15 + 0.35 * (attackForce / (maxAttackForce * 0.5)))
                End If
            End Sub
            ''' <summary>
            ''' Launches toward the point from the prop's current position. The prop is detached
            ''' first, so physics moves it from here on. If the prop no longer exists this throws,
            ''' and released stays False.
            ''' </summary>
            Public Sub shoot(pTargetCoord As Vector3)
                If Exists(objAux) Then
                    objAux.Detach()
                    direction = (pTargetCoord - objAux.Position).Normalized

                    ' This is the same off-then-on pair that tick uses when it ignores an early
                    ' hit.
                    setEntRecordsCollision(objAux, False)
                    setEntRecordsCollision(objAux, True)
                    ' launchTime is the reference for both the 10 ms arming delay and the 1000 ms lifetime
                    ' in tick.
                    launchTime = Now
                Else
                    Throw New Exception("ne")
                End If

                ptfx_setAlpha(trailFx, 2)
                ' released switches tick from the holding branch to the flight branch.
                released = True
            End Sub
            Public Sub shoot(pTarget As Entity)
                ' target makes tick steer toward the entity's current position on every tick.
                target = pTarget
                shoot(pTarget.Position)
            End Sub
            ''' <summary>
            ''' Per-frame driver. While released it steers, pushes, checks range, impact and
            ''' lifetime. Otherwise it keeps the unreleased prop attached and hidden. Every end of
            ''' flight leaves through an exception ("away", "done", "done2"), so the caller of tick
            ''' has to handle them. Within tick, only the impact path calls remove.
            ''' </summary>
            Public Sub tick()
                If released Then
                    objAux.IsVisible = False

                    If Exists(target) Then
                        direction = (target.Position - objAux.Position).Normalized

                        ' Once the fireball is farther from the user than the target is, it counts
                        ' as past the target, and homing stops with the last direction kept. For
                        ' example, with a target 30 units from the user and the fireball at 31,
                        ' the target is dropped.
                        If objAux.Position.DistanceTo(user.Position) > target.Position.DistanceTo(user.Position) Then
                            target = Nothing
                        End If
                    End If


                    ' The base speed is the user's own speed on foot, or the vehicle's speed when
                    ' driving, so the push grows with the launcher's speed. Driving at 30 gives a
                    ' multiplier of 50.
                    Dim vel = user.Velocity, upSpeed As Double = vel.Length

                    If Exists(user.CurrentVehicle) Then
                        upSpeed = user.CurrentVehicle.Speed

                        ' The max speed is raised only when the user is in a vehicle. On foot
                        ' there is also no initial velocity, only the per-tick force below.
                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, objAux, 500.0)

                        ' firstPush lets the launch velocity be set only once. After that, force is added
                        ' every tick.
                        If firstPush Then
                            firstPush = False

                            objAux.Velocity = direction * CSng(20 + upSpeed)
                        End If
                    End If

                    objAux.ApplyForce(direction * CSng(20 + upSpeed))

                    ' Beyond 200 units from the user the flight is abandoned with "away".
                    If objAux.Position.DistanceTo(user.Position) > 200 Then
                        Throw New Exception("away")
                    End If

                    If entHitAnything(objAux) Then
                        Dim minExplodeDist As Short = 10
                        ' A hit is ignored when it comes within 10 ms of launchTime or while the
                        ' prop touches the user's vehicle. Collision recording is reset and
                        ' launchTime renewed, which also restarts the 1000 ms lifetime.
                        If Not (Now.Subtract(launchTime).TotalMilliseconds >= minExplodeDist AndAlso (Not Exists(user.CurrentVehicle) OrElse Not objAux.IsTouching(user.CurrentVehicle))) Then
                            setEntRecordsCollision(objAux, False)
                            setEntRecordsCollision(objAux, True)
                            launchTime = Now
                        Else
                            ' The position is saved first because remove deletes the prop and
                            ' clears objAux.
                            Dim lastPos As Vector3 = objAux.Position

                            remove()


                            Const upScale As Short = 3

                            Dim groundPos As Vector3 = getGroundPos(lastPos + Vector3.WorldUp * upScale / 2)
                            ' val is the charge fraction from 0 to 1. A charge of 250 gives val
                            ' 0.5: the explosion gets 3.0 and 0.6 as its size arguments, and the
                            ' push radius is 10.5. At full charge the radius is 18.
                            Dim val As Double = System.Math.Min(1, attackForce / maxAttackForce)

                            addExplosion(lastPos, TExplosionType.PetrolPump, 0.5 + 5 * val, 0.1 + 1 * val, True, True, Nothing)

                            Dim dist As Double = System.Math.Min(40, 3 + 15 * val)

                            For Each o In World.GetNearbyEntities(lastPos, CSng(dist))

                                If Exists(o) AndAlso o.Handle <> user.Handle Then
                                    ' Each nearby entity except the user is pushed away from the
                                    ' blast, aimed at a point 1 unit above it for lift. The force
                                    ' is the radius minus its distance, so with radius 10.5 an
                                    ' entity 4 units away gets 6.5. Each one also gets a fire on
                                    ' the ground beneath it.
                                    o.ApplyForce(Vector3.Normalize(o.Position + Vector3.WorldUp - lastPos) * CSng(dist - o.Position.DistanceTo(lastPos)), Vector3.WorldEast + Vector3.WorldNorth)

                                    Dim fire = New TEffect(getGroundPos(o.Position + Vector3.WorldUp * upScale / 2))

                                    effects.Add(fire)
                                End If

                            Next

                            ' The loop runs CShort(11*val)+1 times. val 0.5 gives CShort(5.5) = 6
                            ' (rounded to even), so 7 fires scattered up to 5 units around groundPos.
                            For i As Short = 0 To CShort(11 * val)
                                ' The upper bound of rnd.Next is exclusive. With val 0 both
                                ' conversions give 0, so one fire is placed exactly at groundPos,
                                ' because Next(0, 0) returns 0.
                                Dim fire = New TEffect(groundPos.Around(rnd.[Next](0, CInt(11 * val))))

                                effects.Add(fire)
                            Next

                            ' released is cleared before the throw, so a later tick takes the
                            ' holding branch, which does nothing once objAux is gone.
                            released = False

                            Throw New Exception("done")
                        End If
                    End If

                    ' With no accepted hit within 1000 ms of launchTime, the flight ends with
                    ' "done2".
                    If Now.Subtract(launchTime).TotalMilliseconds > 1000 Then
                        Throw New Exception("done2")
                    End If
                Else
                    If Exists(objAux) Then
                        ' The prop is reattached to the right hand only if it is not attached to
                        ' the user at all. The root attachment made in a vehicle counts as
                        ' attached, so it stays in place.
                        If Not objAux.IsAttachedTo(user) Then
                            objAux.Detach()

                            objAux.AttachTo(user, user.GetBoneIndex(Bone.SKEL_R_Hand), New Vector3(0.09F, -0.05F, -0.04F), Vector3.Zero)
                        End If

                        objAux.IsVisible = False
                    End If
                End If
            End Sub
            ''' <summary>
            ''' Stops each effect handle that is not -1, deletes the prop and clears objAux. After
            ''' this, Exists(objAux) is false, so the holding branch of tick skips it and shoot
            ''' throws.
            ''' </summary>
            Public Sub remove()
                If fireFx <> -1 Then
                    ptfx_stop(fireFx)
                End If
                If trailFx <> -1 Then
                    ptfx_stop(trailFx)
                End If
                If ringFx <> -1 Then
                    ptfx_stop(ringFx)
                End If

                If Exists(objAux) Then
                    objAux.Delete()
                End If

                objAux = Nothing
            End Sub
        End Class
        Public Enum TAttackMode
            fireball = 1   '' fireball
            chain = 2    '' chain gun
            penanceStare = 3    '' stare
            flameThrower = 4
        End Enum
        Public Enum TChainAttackType
            hit = 0
            flames = 1
            smash = 2
        End Enum

    End Class

    ''' <summary>
    ''' A script fire at a fixed spot that lives 7500 ms, with a flickering light that brightens
    ''' over time. It does not register itself; callers add it to effects.
    ''' </summary>
    Private Class TEffect
        Private basePos As Vector3
        Private timerCreated As DateTime

        Public id As Integer = 0
        ''' <summary>
        ''' intensity grows by 0.01 per tick from 0.1 to about 1, which takes roughly 90 ticks.
        ''' </summary>
        Private intensity As Double = 0.1

        Public Sub New(pPos As Vector3)
            basePos = pPos

            startFire(basePos)

            timerCreated = Now
        End Sub
        ''' <summary>
        ''' Over land the fire burns at firePos as given. When the map ray from 1.5 above to 0.5
        ''' below finds nothing and the water probe succeeds, the fire is lifted to 0.1 above the
        ''' water height sampled 2 units up, so it burns on the surface. The ray uses basePos, which
        ''' equals firePos when called from the constructor.
        ''' </summary>
        Private Sub startFire(firePos As Vector3)
            Dim raycastResults As RaycastResult = World.Raycast(basePos + Vector3.WorldUp * 1.5F, basePos + Vector3.WorldDown * 0.5F, IntersectOptions.Map)

            If Not raycastResults.DitHitAnything Then
                Dim outVar As New OutputArgument()
                Dim getWaterHeightResult As Boolean = Native.Function.Call(Of Boolean)(Hash.TEST_PROBE_AGAINST_WATER, basePos.X, basePos.Y, basePos.Z + 1.0F, basePos.X, basePos.Y, basePos.Z - 0.5, outVar)

                If getWaterHeightResult Then
                    firePos.Z = CSng(getWaterHeight(firePos + Vector3.WorldUp * 2.0F) + 0.1)
                End If
            End If

            ' The handle is kept in id so finish can remove the fire. An id of 0 means no fire.
            id = Native.Function.Call(Of Integer)(Hash.START_FIRE, firePos.X, firePos.Y, firePos.Z, 0, False)
        End Sub
        Public Sub tick()
            ' After 7500 ms, finish runs on every tick, and since id is then 0 it does nothing.
            ' The light is drawn only before that point.
            If Now.Subtract(timerCreated).TotalMilliseconds > 7500 Then
                finish()
            Else
                ' The check runs only when mGhostRiderPedModelTimer is a multiple of 25. With neither ground nor water
                ' under it, the fire is put out early.
                If mGhostRiderPedModelTimer Mod 25 = 0 Then
                    Dim raycastResults As RaycastResult = World.Raycast(basePos + Vector3.WorldUp * 1.5F, basePos + Vector3.WorldDown * 0.5F, IntersectOptions.Map)

                    If Not raycastResults.DitHitAnything Then
                        Dim outVar As New OutputArgument()
                        Dim getWaterHeightResult As Boolean = Native.Function.Call(Of Boolean)(Hash.TEST_PROBE_AGAINST_WATER, basePos.X, basePos.Y, basePos.Z + 1.0F, basePos.X, basePos.Y, basePos.Z - 0.5, outVar)

                        If Not getWaterHeightResult Then
                            finish()
                        End If
                    End If
                End If

                ' The range is 2 * intensity, and the brightness is a random 2 to 5 times
                ' intensity on each tick, giving a flicker. At intensity 0.5 the range is 1 and
                ' the brightness is between 1 and 2.5.
                World.DrawLightWithRange(basePos + Vector3.WorldUp * 0.2F, Color.FromArgb(255, 255, 150, 50), CSng(2 * intensity), CSng((2 + rnd.NextDouble() * 3) * intensity))

                If intensity < 1 Then
                    intensity += 0.01
                End If
            End If
        End Sub
        ''' <summary>
        ''' Can be called repeatedly, because id is zeroed after the first removal.
        ''' </summary>
        Public Sub finish()
            If id <> 0 Then
                Native.Function.Call(Hash.REMOVE_SCRIPT_FIRE, id)
            End If

            id = 0
        End Sub
    End Class

    ''' <summary>
    ''' Wraps a particle handle with a lifetime in milliseconds, held in a Short, so up to 32767.
    ''' The handle is stopped after timeAlive, and it can fade size and alpha during the second half
    ''' of that time. A start value of -1 turns the matching fade off.
    ''' </summary>
    Public Class TTempPTFX
        Public fxid As Integer
        Public timerAlive As DateTime
        Private timeAlive As Short
        Public ent As Entity = Nothing
        Private sizeFadeStart As Double = -1
        Private alphaFadeStart As Double = -1

        ''' <summary>
        ''' Construction registers the instance in tmpEff, so callers need keep no reference.
        ''' </summary>
        Public Sub New(pFXId As Integer, pEnt As Entity, Optional pTimeAlive As Short = 5000, Optional psizeFadeStartValue As Double = -1, Optional palphaFadeStartValue As Double = -1)
            fxid = pFXId
            timeAlive = pTimeAlive
            ent = pEnt
            sizeFadeStart = psizeFadeStartValue
            alphaFadeStart = palphaFadeStartValue

            timerAlive = Now

            tmpEff.Add(Me)

            ' At most 50 are kept. Stopping the oldest removes it from tmpEff, bringing the count
            ' back to 50.
            If tmpEff.Count > 50 Then
                tmpEff(0).stopFX()
            End If
        End Sub
        ''' <summary>
        ''' Worked example: with timeAlive 10000 and alive 7500, fadeDelay is 5000 and alive2 is
        ''' 2500, so the factor is 0.5 and a size start of 2 gives a scale of 1. The floors of 0.01
        ''' and 0.001 keep values from reaching zero.
        ''' </summary>
        Public Sub tick()
            Dim alive = Now.Subtract(timerAlive).TotalMilliseconds

            If alive > timeAlive Then
                stopFX()
            Else
                If sizeFadeStart <> -1 OrElse alphaFadeStart <> -1 Then
                    Dim fadeDelay As Double = timeAlive * 0.5

                    If alive > fadeDelay Then
                        Dim alive2 = alive - timeAlive * 0.5

                        If sizeFadeStart <> -1 Then
                            ptfx_setScale(fxid, System.Math.Max(0.01, sizeFadeStart * (1 - (alive2 / fadeDelay))))
                        End If

                        If alphaFadeStart <> -1 Then
                            ptfx_setAlpha(fxid, System.Math.Max(0.001, alphaFadeStart * (1 - (alive2 / fadeDelay))))
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' A handle of -1 is not stopped, but the instance still leaves tmpEff.
        ''' </summary>
        Private Sub stopFX()
            If fxid <> -1 Then
                ptfx_stop(fxid)
            End If

            tmpEff.Remove(Me)
        End Sub
    End Class

    Private Class TTempFx
        Private timerStep As DateTime
        Private fxId As Integer
        Private stage As Short = 0
        Private hitPos As Vector3
        ''' <summary>
        ''' Sets the effect's alpha to 1 and registers the instance in tempFx, whose tick list
        ''' drives the two stages.
        ''' </summary>
        Public Sub New(pFXID As Integer, pHitPos As Vector3, startPos As Vector3)
            fxId = pFXID
            hitPos = pHitPos
            timerStep = Now

            ptfx_setAlpha(fxId, 1)

            tempFx.Add(Me)
        End Sub
        ''' <summary>
        ''' Two 100 ms stages: first the effect moves to hitPos in remoteProp's local space, then it is
        ''' stopped and taken off tempFx.
        ''' </summary>
        Public Sub tick()
            If stage = 0 Then
                If Now.Subtract(timerStep).TotalMilliseconds > 100 Then
                    ptfx_setOffset(fxId, remoteProp.GetOffsetFromWorldCoords(hitPos), Vector3.Zero)

                    timerStep = Now
                    stage = 1
                End If
            Else
                If Now.Subtract(timerStep).TotalMilliseconds > 100 Then
                    If fxId <> -1 Then
                        ptfx_stop(fxId)
                    End If

                    tempFx.Remove(Me)
                End If
            End If
        End Sub
    End Class

    Partial Private Class TVehicleBackup
        ''' <summary>
        ''' Holds three handles per wheel bone found on the model, so at most 12.
        ''' </summary>
        Private wheelFx As New List(Of Integer)
        Private kr As Integer = -1
        Private ks As Integer = -1

        ''' <summary>
        ''' Starts at Zero, so the first tick with wheel fires enabled drops fires unless the
        ''' vehicle is near the origin.
        ''' </summary>
        Private lastFireDropPos As Vector3 = Vector3.Zero

        ''' <summary>
        ''' True only when the constructor received an existing vehicle. tick uses veh without
        ''' checking it, so callers rely on this flag.
        ''' </summary>
        Public bOk As Boolean = False
        Private isBike As Boolean = False 'bike, quad?
        Private isDaemon As Boolean = False
        Private airborne As Boolean = False

        Private lastTurnTime As DateTime, maxLean As Short = 40

        Private lastDriverTask As DateTime, isBoat As Boolean = False
        Private lastWaterTime As DateTime = Now.Subtract(New TimeSpan(0, 0, 2))
        Private turnForce As Double = 0.1

        Private frontCollision As Boolean = False
        Private sideCollision As Boolean = False

        Private inWallMode As Boolean = False
        Private turboStarting As Boolean = True
        Private turboOn As Boolean = False
        Private turboFx As New List(Of Integer)
        Private turboOffTime As DateTime
        Private turboFlameFx As Integer = -1
        ''' <summary>
        ''' Prepares the vehicle: proofs, a native call, wheel fire effects, tyres that cannot
        ''' burst, repair of the listed tyre indices and the model flags used by the ticks. If v
        ''' does not exist, nothing is set up and bOk stays False.
        ''' </summary>
        Public Sub New(v As Vehicle)
            veh = v

            If Exists(veh) Then
                setEntityProofs(veh, True, True, True, False, False, False, False, False)

                Native.Function.Call(CType(&HB8FEAEEBCC127425UL, Hash), veh)

                If wheelFx.Count = 0 Then
                    startWheelFx("wheel_lr")
                    startWheelFx("wheel_rr")

                    startWheelFx("wheel_lf")
                    startWheelFx("wheel_rf")
                End If

                veh.CanTiresBurst = False
                veh.FixTire(0)
                veh.FixTire(4)

                veh.FixTire(2)
                veh.FixTire(1)

                veh.FixTire(5)
                veh.FixTire(3)

                veh.FixTire(45)
                veh.FixTire(47)

                ' isBike covers bicycles, motorbikes and quad bikes.
                isBike = veh.Model.IsBicycle OrElse veh.Model.IsBike OrElse veh.Model.IsQuadbike

                isDaemon = veh.Model.Hash = getHashKey("daemon")

                isBoat = veh.Model.IsBoat

                bOk = True
            End If
        End Sub
        ''' <summary>
        ''' Bones missing on the model are skipped. Three effects share the bone with the same small
        ''' left offset, and the last two get their alpha set right after starting.
        ''' </summary>
        Private Sub startWheelFx(boneName As String)
            If getEntityBoneIndexByName(veh, boneName) > -1 Then
                Dim wheelLBone As Vector3 = getEntityBoneCoord(veh, boneName)
                Dim fxid As Integer
                fxid = ptfx_startOnEntityBone(veh, "ent_ray_heli_aprtmnt_s_fire", "core", getEntityBoneIndexByName(veh, boneName), Vector3.RelativeLeft * 0.045F, New Vector3(0, 0, 0), 0.3)
                wheelFx.Add(fxid)

                wheelFx.Add(ptfx_startOnEntityBone(veh, "scr_ojdg4_train_fire", "scr_oddjobtraffickingair", getEntityBoneIndexByName(veh, boneName), Vector3.RelativeLeft * 0.045F, New Vector3(0, 0, 0), 0.25))
                ptfx_setAlpha(wheelFx(wheelFx.Count - 1), 7)

                wheelFx.Add(ptfx_startOnEntityBone(veh, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", getEntityBoneIndexByName(veh, boneName), Vector3.RelativeLeft * 0.045F, New Vector3(0, 0, 0), 0.0005))
                ptfx_setAlpha(wheelFx(wheelFx.Count - 1), 10)
            End If
        End Sub
        Public Sub tick()
            If bEnableWheelFires Then
                Dim currLBackOffset As Vector3 = veh.GetOffsetInWorldCoords(Vector3.RelativeBack * 2)

                ' Fires drop only when a point 2 units behind the vehicle has moved more than 0.5
                ' since the last drop. There is at most one drop per rear wheel per tick, so at
                ' high speed the gaps grow beyond 0.5. Each fire is placed 0.25 below the rear
                ' wheel bone.
                If currLBackOffset.DistanceTo(lastFireDropPos) > 0.5 Then
                    lastFireDropPos = veh.GetOffsetInWorldCoords(Vector3.RelativeBack * 2)

                    If getEntityBoneIndexByName(veh, "wheel_lr") > -1 Then
                        Dim posLB As Vector3 = getEntityBoneCoord(veh, "wheel_lr") + Vector3.WorldDown * (0.25F)

                        Dim fire As New TEffect(posLB)

                        effects.Add(fire)
                    End If

                    If getEntityBoneIndexByName(veh, "wheel_rr") > -1 Then
                        Dim posRB As Vector3 = getEntityBoneCoord(veh, "wheel_rr") + Vector3.WorldDown * (0.25F)

                        Dim fire As New TEffect(posRB)

                        effects.Add(fire)
                    End If
                End If
            End If

            ' On the daemon model, a muzzle-flash effect is triggered at each headlight on every
            ' tick. The bone position is converted to a vehicle-local offset and shifted 0.015
            ' along Y.
            If isDaemon Then
                '' it is jonny!

                If veh.GetBoneIndex("headlight_l") > -1 Then
                    ptfx_triggerOnEntity(veh, "muz_assault_rifle", "scr_fbi5a", veh.GetOffsetFromWorldCoords(getEntityBoneCoord(veh, "headlight_l")) + New Vector3(0, 0.015F, 0), New Vector3(90, -90, 0), 0.45)
                End If

                If veh.GetBoneIndex("headlight_r") > -1 Then
                    ptfx_triggerOnEntity(veh, "muz_assault_rifle", "scr_fbi5a", veh.GetOffsetFromWorldCoords(getEntityBoneCoord(veh, "headlight_r")) + New Vector3(0, 0.015F, 0), New Vector3(90, -90, 0), 0.45)
                End If
            End If

            ' Repairs run only when mGhostRiderPedModelTimer is a multiple of 100. Each value below 1000 gets +100, so
            ' it can end slightly above 1000.
            If mGhostRiderPedModelTimer Mod 100 = 0 Then
                If Not veh.IsDriveable Then
                    veh.Repair()
                End If

                If veh.EngineHealth < 1000 Then
                    veh.EngineHealth += 100
                End If

                If veh.PetrolTankHealth < 1000 Then
                    veh.PetrolTankHealth += 100
                End If

                If veh.Health < 1000 Then
                    veh.Health += 100
                End If
            End If

            ' These five steps run on every tick, in this order, after the periodic repairs.
            turboTick()

            wallTick()

            waterTick()

            landingTick()

            pushAheadTick() '' accelerating, hunt up cars
        End Sub
        ''' <summary>
        ''' A landing faster than 10 downward sets off two explosions and a petrol fire, each scaled
        ''' by bof = -Vz * 0.025. Falling at 20 gives bof 0.5, an explosion size of 0.5 and a second
        ''' value of 0.1, which caps at 1 from bof 5. The capsule has radius 0.2, runs 1 unit down
        ''' and ignores the vehicle. While IsOnAllWheels is true nothing changes, including
        ''' airborne.
        ''' </summary>
        Private Sub landingTick()
            ' airborne marks that the vehicle was seen with nothing within 1 m below it. The first tick
            ' that finds ground again counts as a landing.
            If veh.IsOnAllWheels Then
            Else
                Dim raycastResults As RaycastResult = World.RaycastCapsule(veh.Position, veh.Position + Vector3.WorldDown, 0.2F, IntersectOptions.Everything, veh)

                If raycastResults.DitHitAnything Then
                    If airborne Then
                        airborne = False

                        If veh.Velocity.Z < -10 Then
                            Dim bof As Double = veh.Velocity.Z * -0.025

                            World.AddExplosion(raycastResults.HitCoords, ExplosionType.Bike, CSng(1 * bof), CSng(System.Math.Min(1, 0.2 * bof)))
                            World.AddExplosion(raycastResults.HitCoords, ExplosionType.Molotov1, CSng(1 * bof), CSng(System.Math.Min(1, 0.2 * bof)))

                            If createRemoteProp() Then
                                ' The local is never used, because the constructor adds the effect
                                ' to tmpEff. It lives 10000 ms, and its size fades from bof over
                                ' the last 5000 ms.
                                Dim fx = New TTempPTFX(ptfx_startOnEntity(remoteProp, "scr_fin_fire_petrol_trev", "scr_finale1", remoteProp.GetOffsetFromWorldCoords(raycastResults.HitCoords), Vector3.Zero, bof), remoteProp, 10000, bof)
                            End If
                        End If
                    End If
                Else
                    airborne = True
                End If
            End If
        End Sub
        ''' <summary>
        ''' Runs only while the vehicle is attached to an existing tmpJetSki. The vehicle is
        ''' detached and its collision restored before the carrier is deleted and the reference
        ''' cleared.
        ''' </summary>
        Private Sub removeCarrier()
            If Exists(tmpJetSki) AndAlso veh.IsAttachedTo(tmpJetSki) Then
                setCollision(tmpJetSki, False, True)
                veh.Detach()
                setCollision(veh, True, True)

                tmpJetSki.Delete()
                tmpJetSki = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Runs only within 100 ms of timerAccelerating. Rays reach 3 units ahead along the
        ''' heading, with their ends raised by upScale. Floating-point rounding makes 0.2 added
        ''' three times slightly more than 0.6, so rays are cast at heights 0, 0.2 and 0.4. Each
        ''' entity that is hit and touching gets a unit push along the heading, once for every ray
        ''' that hits it.
        ''' </summary>
        Private Sub pushAheadTick()
            If Now.Subtract(timerAccelerating).TotalMilliseconds < 100 Then
                Dim upScale As Double = 0

                While upScale <= 0.6
                    Dim raycastResults As RaycastResult = World.Raycast(veh.Position, veh.Position + HeadingToDirection(veh.Heading) * 3 + Vector3.WorldUp * CSng(upScale), IntersectOptions.Everything, veh)

                    If raycastResults.DitHitEntity AndAlso (raycastResults.HitEntity.IsTouching(veh) OrElse veh.IsTouching(raycastResults.HitEntity)) Then
                        raycastResults.HitEntity.ApplyForce(HeadingToDirection(veh.Heading))
                    End If

                    upScale += 0.2
                End While
            End If
        End Sub
    End Class
End Class
