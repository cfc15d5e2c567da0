' Runs the rider's attacks each tick: the fireball held in the hand and thrown, a flame thrower
' from the head, the penance stare and the chain attacks. While input is held, chargeAttack builds
' up charge and sets chargingAttack. attack releases the charge: it records lastAttackTime, target
' and attackDir and clears chargingAttack. attackTick then spawns the held fireball, ticks all
' fireballs, stares and burn victims, runs flameThrowerTick and steps the throw animation.
' chainAttackTick dispatches the chosen chain attack. The state these methods share is mainly
' heldFireball, attacking, chargingAttack, target and lastAttackTime.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class GhostRider : Inherits Script
    Partial Private Class TGhostRider
        ''' <summary>
        ''' The stare being charged or released; chargeAttack reuses the existing stare for the same
        ''' victim, and chargePercent reads its level.
        ''' </summary>
        Private currentStare As TPenanceStare 'penance stare
        Private lastAttackTime As DateTime
        Public attacking As Boolean
        Public target As Entity
        ''' <summary>
        ''' Throw direction for a fireball with no live target; the aim point is 50 units from the
        ''' right hand along it.
        ''' </summary>
        Private attackDir As Vector3
        ''' <summary>
        ''' Set by chargeAttack and cleared by attack; the flame thrower burns only while this is
        ''' true in flameThrower mode.
        ''' </summary>
        Public chargingAttack As Boolean
        ''' <summary>
        ''' Holds chargingAttack as it was at the start of the current attackTick.
        ''' </summary>
        Private wasCharging As Boolean
        Private fastMoveStyle As Boolean 'is running/walking faster
        Private flameThrowerOff As Boolean
        ''' <summary>
        ''' Effect ids of the fire ring on the head; ids of -1 are skipped when stopping.
        ''' </summary>
        Private flameRingFx As List(Of Integer)
        Private flameFx As List(Of Integer)
        Private flameFxStart As DateTime
        Private lastFlamePulse As DateTime
        ''' <summary>
        ''' Added to the base flame reach of 10; it grows by 0.2 per pulse until it reaches at least
        ''' 5, and resets to 0 on release.
        ''' </summary>
        Private extraFlameReach As Double
        Private jawAngle As Short
        ''' <summary>
        ''' Cached entities within flame reach, tested on each flame pulse.
        ''' </summary>
        Private nearbyEntities As List(Of Entity)
        ''' <summary>
        ''' Peds playing the on-fire animation, at most one per ped handle; an entry is dropped when
        ''' its ped dies or its tick throws.
        ''' </summary>
        Private burnVictims As List(Of TBurnVictim)
        'Chain
        Private chainCharge As Short
        Private maxChainCharge As Short
        ''' <summary>
        ''' Picked by chargeAttack from the chain charge and read by chainAttackTick to choose
        ''' smash, hit or flames.
        ''' </summary>
        Public chainAttack_type As TChainAttackType
        Private chainAttackStage As Short
        Private chainAttacking As Boolean
        Private chainStageTime As DateTime
        ''' <summary>
        ''' Cleared whenever a chain attack starts.
        ''' </summary>
        Private chainAttackFx As List(Of Integer)
        Private targetAlpha As Short

        ''' <summary>
        ''' Runs every tick, and the order matters: the held fireball is created first, then all
        ''' effects are ticked, then the throw is advanced.
        ''' </summary>
        Private Sub attackTick()
            Dim i As Short
            Dim animTime As Double
            Dim v As DateTime = Now

            ' For 3000 ms after an attack the faster movement style is used. fastMoveStyle makes the clipset
            ' call happen once instead of every tick. In flame thrower mode flameThrowerTick sets the
            ' clipset, so it is not reverted here.
            If (Now.Subtract(lastAttackTime).TotalMilliseconds < 3000) Then
                If Not fastMoveStyle Then
                    fastMoveStyle = True
                    Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_action@generic@core", 2.0)
                End If
            ElseIf fastMoveStyle AndAlso attackMode <> TAttackMode.flameThrower Then
                fastMoveStyle = False
                Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_m@brave", 1.0)
            End If

            ' Snapshot taken before this tick's charge or release changes.
            wasCharging = chargingAttack


            ' A fireball sits in the hand only while the user is unarmed and in fireball mode; in
            ' every other case it is removed.
            If isUnarmed(user) Then
                If attackMode = TAttackMode.fireball Then
                    If Not attacking Then
                        If heldFireball Is Nothing Then
                            ' A new fireball appears only when none is held, no attack is running
                            ' and more than 500 ms have passed since the last attack; GoTo done
                            ' skips the creation.
                            If Now.Subtract(lastAttackTime).TotalMilliseconds <= 500 Then GoTo done
                        Else
                            GoTo done
                        End If
                        heldFireball = New TFireball(user)
                        ' The held fireball also goes into fireballs, so it ticks with the thrown
                        ' ones from the start.
                        fireballs.Add(heldFireball)
                    End If
                Else
                    removeHeldFireball()
                End If
            Else
                removeHeldFireball()
            End If
done:

            ' Counting down keeps RemoveAt from shifting items not yet visited. Any exception from
            ' tick ends that fireball: it is removed and dropped from the list.
            For i = fireballs.Count - 1 To 0 Step -1
                Try
                    fireballs(i).tick()
                Catch e As Exception
                    fireballs(i).remove()
                    fireballs.RemoveAt(i)
                End Try
            Next

            For i = penanceStareList.Count - 1 To 0 Step -1
                Try
                    penanceStareList(i).tick()
                Catch e As Exception
                    ' A failing stare is finished before it leaves the list.
                    penanceStareList(i).finish()
                    penanceStareList.RemoveAt(i)
                End Try
            Next

            For i = burnVictims.Count - 1 To 0 Step -1
                Try
                    burnVictims(i).tick()
                    ' A dead ped throws on purpose, so it reuses the removal in the Catch.
                    If burnVictims(i).ped.IsDead Then Throw New Exception("done")
                Catch e As Exception
                    burnVictims.RemoveAt(i)
                End Try
            Next

            ' Called in every mode; when the flame thrower is not charging, it runs its one-time
            ' teardown and closes the jaw.
            flameThrowerTick()

            'throw fireball?
            If attacking Then
                If attackMode = TAttackMode.fireball Then
                    v = Now
                    ' For the first 100 ms after attack the animation check is skipped, so the
                    ' throw is not ended before the animation is reported as playing. After that,
                    ' a stopped animation ends the attack and discards any fireball still held.
                    If (v.Subtract(lastAttackTime).TotalMilliseconds > 100) AndAlso Not THelper.anim_isPlayingPedAnim(user, "weapons@projectile@", "throw_m_fb_stand", 1) Then
                        'remove fireball
                        THelper.anim_stopPedAnim(user, "weapons@projectile@", "throw_m_fb_stand", 2)
                        If heldFireball IsNot Nothing Then
                            heldFireball.remove()
                            heldFireball = Nothing
                        End If
                        attacking = False
                    Else
                        ' In a vehicle there is no throw animation, so the fireball is shot at
                        ' once; attacking stays true until the 100 ms check ends it.
                        If THelper.Exists(user.CurrentVehicle) Then
                            If heldFireball IsNot Nothing Then
                                If THelper.Exists(target) Then
                                    heldFireball.shoot(target)
                                Else
                                    heldFireball.shoot(user.GetBoneCoord(Bone.SKEL_R_Hand) + attackDir * 50)
                                End If
                                heldFireball = Nothing
                            End If
                        Else
                            ' The animation phase drives the throw. Below 0.15 it plays at 1.1
                            ' speed, from 0.15 to 0.35 it plays at normal speed and the fireball
                            ' leaves the hand, and above 0.35 it stops. At phase 0.2, for example,
                            ' the fireball is shot.
                            animTime = THelper.anim_getAnimTime(user, "weapons@projectile@", "throw_m_fb_stand")
                            If animTime > 0.35 Then
                                'stop
                                THelper.anim_stopPedAnim(user, "weapons@projectile@", "throw_m_fb_stand", 2)
                                attacking = False
                            ElseIf animTime > 0.15 Then
                                'slow down
                                THelper.anim_setAnimSpeed(user, "weapons@projectile@", "throw_m_fb_stand", 1)

                                If heldFireball IsNot Nothing Then
                                    If THelper.Exists(target) Then
                                        heldFireball.shoot(target)
                                    Else
                                        heldFireball.shoot(user.GetBoneCoord(Bone.SKEL_R_Hand) + attackDir * 50)
                                    End If
                                    ' Clearing heldFireball means the fireball is shot only once. The shot
                                    ' fireball stays in fireballs and keeps ticking there.
                                    heldFireball = Nothing
                                End If
                            Else
                                THelper.anim_setAnimSpeed(user, "weapons@projectile@", "throw_m_fb_stand", 1.1)
                            End If
                        End If
                    End If
                End If
            End If
        End Sub


        Private Sub flameThrowerTick()
            ' Tilts all three flame jets by 10 degrees about z.
            Dim angleOffset As Short
            Dim dist As Double
            Dim point As Vector3
            Dim lineDist As Double
            Dim hit As RaycastResult
            Dim fxId As Integer

            If chargingAttack AndAlso attackMode = TAttackMode.flameThrower Then
                ' The nearby-entity list is rebuilt only when empty or when mGhostRiderPedModelTimer is a multiple of
                ' 500. The reach grows from 10 to about 15 units.
                If nearbyEntities.Count = 0 OrElse mGhostRiderPedModelTimer Mod 500 = 0 Then
                    nearbyEntities.Clear()
                    ' The radius follows the current reach, for example 13 when extraFlameReach is
                    ' 3.
                    nearbyEntities.AddRange(World.GetNearbyEntities(user.Position, 10 + extraFlameReach))
                End If

                ' flameThrowerOff makes the setup below run once per activation, and the teardown in
                ' the Else branch run once per release.
                If flameThrowerOff Then
                    flameThrowerOff = False
                    Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_action@generic@core", 1.0)
                    ' The fire ring starts at a scale of 0.0001.
                    flameRingFx.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_amb_fire_ring", "core", New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.0001))

                    ' Moved back one second so the first damage pulse fires on this tick instead
                    ' of 200 ms later.
                    lastFlamePulse = Now.Subtract(New TimeSpan(0, 0, 1))
                End If

                ' jawAngle counts 0 to 15 and is used as the z rotation of jaw. It rises by one per tick
                ' while flaming and falls back after.
                If jawAngle < 15 Then
                    jawAngle += 1
                    If THelper.Exists(jaw) Then jaw.AttachTo(user, user.GetBoneIndex(Bone.SKEL_Head), New Vector3(0.02, 0.035, 0), New Vector3(180, 90, jawAngle))
                End If

                ' Three flame effects are placed out from the head at growing offsets and sizes.
                ' After 6000 ms they are stopped and cleared, so the next tick starts them again.
                ' Ids of -1 are never stopped.
                If flameFx.Count = 0 Then
                    angleOffset = 10
                    flameFx.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 0.15, 0), New Vector3(0, 90, 95 - angleOffset), 1.25))
                    flameFx.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 1.2, 0), New Vector3(0, 90, 85 - angleOffset), 2.5))
                    flameFx.Add(THelper.ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 2.5, 0), New Vector3(0, 90, 80 - angleOffset), 5))
                    flameFxStart = Now
                ElseIf (Now.Subtract(flameFxStart).TotalMilliseconds > 6000) Then
                    For Each fxId In flameFx
                        If ((fxId <> -1)) Then THelper.ptfx_stop(fxId)
                    Next
                    flameFx.Clear()
                End If

                ' Damage is applied in pulses more than 200 ms apart, not every tick; the reach
                ' also grows only here.
                If (Now.Subtract(lastFlamePulse).TotalMilliseconds > 200) Then
                    lastFlamePulse = Now

                    For Each ent As Entity In nearbyEntities
                        Try
                            ' Skips the user and anything attached to the user, such as jaw.
                            If (THelper.Exists(ent) AndAlso ent.Handle <> user.Handle AndAlso Not ent.IsAttachedTo(user)) Then
                                dist = ent.Position.DistanceTo(user.Position)

                                ' If the entity is closer to a point 0.1 behind the user than to
                                ' the user, it is behind the user and cannot be hit.
                                If dist > ent.Position.DistanceTo(user.GetOffsetInWorldCoords(Vector3.RelativeBack * 0.1)) Then
                                    Continue For
                                End If

                                ' point lies the same distance ahead along the facing direction,
                                ' and lineDist is how far the entity is from that line of fire.
                                point = user.Position + THelper.RotationToDirection(user.Rotation) * dist
                                lineDist = point.DistanceTo(ent.Position)

                                ' The cone is at least 1.5 units wide and widens to a quarter of
                                ' the distance. An entity 8 units away and 1.8 off the line is
                                ' hit, because 1.8 < 8 * 0.25 = 2.
                                If lineDist < 1.5 OrElse lineDist < dist * 0.25 Then
                                    flameHit(ent)
                                End If
                            End If
                        Catch
                        End Try
                    Next

                    ' The ray reaches full range along the facing direction and excludes the user.
                    ' An entity found by both tests gets flameHit twice in one pulse.
                    hit = World.Raycast(user.Position, user.Position + THelper.RotationToDirection(user.Rotation) * (10 + extraFlameReach), IntersectOptions.Everything, user)
                    If hit.DitHitEntity Then flameHit(hit.HitEntity)

                    ' At 0.2 per pulse of more than 200 ms, full reach takes at least about 5
                    ' seconds of flaming.
                    If extraFlameReach < 5 Then extraFlameReach += 0.2
                End If
            Else
                ' The teardown runs once per release: it stops the ring and flame effects, clears
                ' the cache, resets the reach and restores the normal clipset.
                If Not flameThrowerOff Then
                    flameThrowerOff = True
                    extraFlameReach = 0
                    nearbyEntities.Clear()
                    For Each fxId In flameRingFx
                        If ((fxId <> -1)) Then THelper.ptfx_stop(fxId)
                    Next
                    flameRingFx.Clear()
                    For Each fxId In flameFx
                        If ((fxId <> -1)) Then THelper.ptfx_stop(fxId)
                    Next
                    flameFx.Clear()
                    Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_m@brave", 1.0)
                End If

                ' The jaw closes by one step per tick after release, back to 0.
                If jawAngle > 0 Then
                    jawAngle -= 1
                    If THelper.Exists(jaw) Then jaw.AttachTo(user, user.GetBoneIndex(Bone.SKEL_Head), New Vector3(0.02, 0.035, 0), New Vector3(180, 90, jawAngle))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Burns one entity hit by the flame. A new fire starts only when tmpEff has no effect on
        ''' it yet, while the push and vehicle damage apply on every hit.
        ''' </summary>
        Private Sub flameHit(ent As Entity)
            Dim isNew As Boolean = True
            Dim size As Double
            Dim fx As TTempPTFX

            ' An existing effect on the same entity gets its timerAlive refreshed instead of a
            ' second fire.
            For Each tempFx As TTempPTFX In tmpEff
                If THelper.Exists(tempFx.ent) AndAlso tempFx.ent.Handle = ent.Handle Then
                    isNew = False
                    tempFx.timerAlive = Now
                End If
            Next

            ' Peds scream on every hit. A living ped under 150 health that is not yet playing
            ' on_fire starts the animation and becomes a burn victim. Any other ped takes 20
            ' damage instead.
            If THelper.isPed(ent) Then
                THelper.playScream(ent)
                If ent.IsAlive AndAlso ent.Health < 150 AndAlso Not THelper.anim_isPlayingPedAnim(ent, "ragdoll@human", "on_fire", 1) Then
                    ' Peds in a vehicle get different animation flags from peds on foot.
                    If CType(ent, Ped).IsInVehicle Then THelper.anim_playPedAnim(ent, "ragdoll@human", "on_fire", 8, CType(24, THelper.animFlags), False) Else _
                    THelper.anim_playPedAnim(ent, "ragdoll@human", "on_fire", 8, THelper.animFlags.unk2_air, False)
                    addBurnVictim(ent, "ragdoll@human", "on_fire", 5000)
                Else
                    THelper.damagePed(ent, 20, 1)
                End If
            End If

            If isNew Then
                ' The fire on the body has a size from 0.5 to 0.7. Vehicles with an engine or
                ' bumper_r bone also get larger fires, from 1.5 to 2.0, on those bones.
                size = 0.5 + rnd.NextDouble * 0.2
                fx = New TTempPTFX(THelper.ptfx_startOnEntity(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 5)
                THelper.ptfx_setAlpha(fx.fxid, 5)
                If THelper.isVehicle(ent) Then
                    If THelper.getEntityBoneIndexByName(ent, "engine") <> -1 Then
                        size = 1.5 + rnd.NextDouble * 0.5
                        fx = New TTempPTFX(THelper.ptfx_startOnEntityBone(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", THelper.getEntityBoneIndexByName(ent, "engine"), Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 2)
                    End If
                    If THelper.getEntityBoneIndexByName(ent, "bumper_r") <> -1 Then
                        size = 1.5 + rnd.NextDouble * 0.5
                        fx = New TTempPTFX(THelper.ptfx_startOnEntityBone(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", THelper.getEntityBoneIndexByName(ent, "bumper_r"), Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 2)
                    End If

                    ' Each new fire on a vehicle takes 100 off its petrol tank health.
                    CType(ent, Vehicle).PetrolTankHealth -= 100
                End If
                Native.Function.Call(Hash.START_ENTITY_FIRE, ent)
            End If


            ' The push fades linearly to zero at the edge of the reach. For example, an entity 5
            ' units away with extraFlameReach = 0 (reach 10) gets 2.5 * 0.5 = 1.25 times its mass coefficient.
            ent.ApplyForce(THelper.RotationToDirection(user.Rotation) * 2.5 * THelper.getMassCoef(ent) * (1 - ent.Position.DistanceTo(user.Position) / (10 + extraFlameReach)))
            ' Vehicle damage is dealt 2 units from the vehicle's centre toward the user, at
            ' heights -0.5, -0.25, 0, 0.25 and 0.5. That is five points, since the 0.25 steps add
            ' up exactly. Each point is turned into vehicle-local coordinates first.
            If THelper.isVehicle(ent) Then
                Dim zOffset As Double = -0.5
                Dim point As Vector3
                Do
                    point = ent.Position + Vector3.Normalize(user.Position - ent.Position) * 2
                    point = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, ent, point.X, point.Y, point.Z + zOffset)
                    Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, ent, point.X, point.Y, point.Z, 200.0, 200.0, 1)
                    zOffset += 0.25
                Loop While zOffset <= 0.5
            End If
        End Sub

        ''' <summary>
        ''' Adds a victim only once per ped handle; later calls for the same ped are ignored. The
        ''' duration is a Short, so it is capped at 32767.
        ''' </summary>
        Private Sub addBurnVictim(victim As Ped, animDict As String, animName As String, Optional duration As Short = 5000)
            For Each item As TBurnVictim In burnVictims
                If THelper.Exists(item.ped) AndAlso item.ped.Handle = victim.Handle Then Exit Sub
            Next
            Dim e As New TBurnVictim(victim, animDict, animName, duration)
            burnVictims.Add(e)
        End Sub

        ''' <summary>
        ''' Returns the charge as a fraction of its maximum: a fireball with attackForce 30 of 60
        ''' gives 0.5. Chain, flame thrower and any case with no held fireball or stare return 1.
        ''' </summary>
        Public Function chargePercent() As Double
            If attacking OrElse chargingAttack Then
                If attackMode = TAttackMode.fireball Then
                    If heldFireball IsNot Nothing Then
                        Return heldFireball.attackForce / heldFireball.maxAttackForce
                    End If
                ElseIf attackMode = TAttackMode.penanceStare Then
                    If currentStare IsNot Nothing Then
                        Return currentStare.level / currentStare.maxLevel
                    End If
                ElseIf attackMode = TAttackMode.chain Then
                    Return 1
                End If
            End If

            Return 1
        End Function

        ''' <summary>
        ''' Called repeatedly while charging. A chain charge inside a vehicle, and a stare at a
        ''' non-ped, are ignored.
        ''' </summary>
        Public Sub chargeAttack(pTarget As Entity)
            Dim targetPos As Vector3
            Dim reset As Boolean = False

            If THelper.Exists(user.CurrentVehicle) AndAlso attackMode = TAttackMode.chain Then Exit Sub

            If attackMode = TAttackMode.penanceStare AndAlso THelper.Exists(pTarget) AndAlso Not THelper.isPed(pTarget) Then
                Exit Sub
            End If

            ' A stare, or a chain below a third of its charge, resets when the target is gone or
            ' out of getTargetRange. A chain charged past a third keeps its state.
            If attackMode <> TAttackMode.chain OrElse chainCharge < maxChainCharge * 0.33 Then
                If attackMode = TAttackMode.chain OrElse attackMode = TAttackMode.penanceStare Then
                    If Not THelper.Exists(Me.target) Then
                        reset = True
                    Else
                        targetPos = Me.target.Position
                        If targetPos.DistanceTo(user.Position) > getTargetRange(Me) Then reset = True
                    End If
                End If
            End If

            If reset Then
                chargingAttack = False
                attacking = False
                If heldFireball IsNot Nothing Then
                    heldFireball.remove()
                    heldFireball = Nothing
                End If
            End If

            ' This is set again right after a reset, so only attacking and the fireball are really
            ' cleared.
            chargingAttack = True

            If attackMode = TAttackMode.fireball Then
                ' On foot each call advances the held fireball's charge through startAttack; in a
                ' vehicle the held fireball is discarded.
                If Not THelper.Exists(user.CurrentVehicle) Then
                    If heldFireball IsNot Nothing Then heldFireball.startAttack()
                Else
                    'if in a vehicle
                    If heldFireball IsNot Nothing Then
                        heldFireball.remove()
                        heldFireball = Nothing
                    End If
                End If
            ElseIf attackMode = TAttackMode.chain Then
                ' chainCharge rises by 4 per call until it reaches maxChainCharge, and can overshoot by up to 3. With
                ' maxChainCharge = 100, chainCharge 36 gives hit and chainCharge 68 gives flames.
                If Not chainAttacking AndAlso chainCharge < maxChainCharge Then
                    chainCharge += 4

                    If chainCharge > maxChainCharge * 0.66 Then
                        chainAttack_type = TChainAttackType.flames
                    ElseIf chainCharge > maxChainCharge * 0.33 Then
                        chainAttack_type = TChainAttackType.hit
                    Else
                        chainAttack_type = TChainAttackType.smash
                    End If
                End If
            ElseIf THelper.Exists(pTarget) Then
                Me.target = pTarget

                If attackMode = TAttackMode.penanceStare Then
                    If THelper.isPed(Me.target) Then
                        ' A stare already in progress on this victim stops here. A new stare turns
                        ' the user toward the victim. In a vehicle the level is set to 30% of
                        ' maximum instead of charging.
                        currentStare = getStareByVictim(Me.target)
                        If currentStare Is Nothing Then
                            currentStare = New TPenanceStare(Me.target, user, Me)
                            penanceStareList.Add(currentStare)
                            THelper.setPedDesiredHeading(user, THelper.directionToHeading(Vector3.Normalize(Me.target.Position - user.Position)))
                        ElseIf currentStare.inProgress Then
                            Exit Sub
                        End If
                        If Not THelper.Exists(user.CurrentVehicle) Then currentStare.charge() Else currentStare.level = currentStare.maxLevel * 0.3
                        attacking = True
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Releases the charge built by chargeAttack; without a prior charge it does nothing.
        ''' </summary>
        Public Sub attack(pTarget As Entity, pDir As Vector3)
            If attacking AndAlso attackMode = TAttackMode.fireball Then Exit Sub 'already attacking
            If Not chargingAttack Then Exit Sub

            If attackMode = TAttackMode.penanceStare AndAlso THelper.Exists(pTarget) AndAlso Not THelper.isPed(pTarget) Then
                Exit Sub
            End If

            ' lastAttackTime drives the 3 s movement style, the 500 ms fireball delay and the 100 ms throw
            ' grace.
            lastAttackTime = Now
            target = pTarget
            attackDir = pDir
            chargingAttack = False

            If attackMode = TAttackMode.flameThrower Then
                attacking = False
            Else
                ' On foot the user turns to pDir, except for a stare with no target.
                If Not THelper.Exists(user.CurrentVehicle) AndAlso Not (attackMode = TAttackMode.penanceStare AndAlso Not THelper.Exists(target)) Then user.Heading = THelper.directionToHeading(pDir)
                ' The chain drag sound plays for a low charge or when there is a target.
                If attackMode = TAttackMode.chain AndAlso (chainCharge < maxChainCharge * 0.33 OrElse THelper.Exists(target)) Then
                    THelper.play3DSound(soundsPath & "ChainDrag.wav", user, False, 1, 150)
                End If

                If attackMode = TAttackMode.fireball Then
                    If heldFireball IsNot Nothing Then
                        ' In a vehicle the fireball is thrown at half its maximum force, with no
                        ' throw animation.
                        If THelper.Exists(user.CurrentVehicle) Then
                            heldFireball.startAttack()
                            heldFireball.attackForce = heldFireball.maxAttackForce * 0.5
                        End If

                        user.Task.ClearAll()
                        ' Tasks are cleared before the throw animation starts; the immediate clear
                        ' is skipped while the user is attached.
                        If Not user.IsAttached Then user.Task.ClearAllImmediately()
                        If Not THelper.Exists(user.CurrentVehicle) Then
                            THelper.anim_playPedAnim(user, "weapons@projectile@", "throw_m_fb_stand", 8, THelper.animFlags.normal, False)
                        Else
                            user.CurrentVehicle.ApplyForce(Vector3.WorldUp, Vector3.WorldNorth * 15)
                        End If
                        attacking = True
                    End If
                ElseIf attackMode = TAttackMode.chain Then
                    ' The chain type chosen during charging is kept; only the stage state is
                    ' reset.
                    startChainAttack()
                    attacking = True
                ElseIf attackMode = TAttackMode.penanceStare Then
                    If currentStare IsNot Nothing AndAlso Not currentStare.inProgress Then
                        ' A stare released in the middle third of its level also calls releaseGrab.
                        If currentStare.level < currentStare.maxLevel * 0.66 AndAlso currentStare.level > currentStare.maxLevel * 0.33 Then
                            releaseGrab()
                            chainTarget = Vector3.Zero
                            chainTipLeads = False
                        End If
                        currentStare.executeAttack()
                        ' 200 is an absolute level, not a fraction, so a stare above level 200
                        ' also grabs the target.
                        If currentStare.level > 200 Then grabEntity(target)

                        attacking = False
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A call during a running chain attack does nothing; otherwise it resets charge, stage,
        ''' effects and stage timer, and sets targetAlpha to 255.
        ''' </summary>
        Private Sub startChainAttack()
            If chainAttacking Then Exit Sub
            chainCharge = 0
            chainAttackStage = 0
            chainAttacking = True
            chainAttackFx.Clear()
            targetAlpha = 255
            chainStageTime = Now
        End Sub

        ''' <summary>
        ''' While a chain attack runs, keeps attacking true and dispatches on chainAttack_type. Any
        ''' exception ends the chain attack and resets chainSpeed, chainTarget and chainTipLeads.
        ''' </summary>
        Private Sub chainAttackTick()
            Try
                If chainAttacking Then
                    attacking = True
                    If chainAttack_type = TChainAttackType.smash Then
                        chainSmashAttack()
                    ElseIf chainAttack_type = TChainAttackType.flames Then
                        chainFlamesAttack()
                    ElseIf chainAttack_type = TChainAttackType.hit Then
                        chainHitAttack()
                    End If
                End If
            Catch
                chainAttacking = False
                attacking = False
                chainSpeed = 1
                chainTarget = Vector3.Zero
                chainTipLeads = False
            End Try
        End Sub

    End Class
End Class
