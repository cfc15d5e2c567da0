' Drives the rider's chain grab, bike ramming and fiery gunfire, each through a per-tick method on
' the nested rider class. grabEntity starts a grab that grabTick then moves through a wind-up
' stage, a pull stage and a hold stage. Along the way it steers the shared chainTarget and
' chainTipLeads values that the chain follows, until releaseGrab restores the target and the
' chain. liftEntity wraps grabEntity for lifting, and dropLiftedEntity undoes it. rammingTick
' sweeps rays ahead of the speeding bike and kicks aside whatever they hit, while gunTick keeps a
' muzzle flame on the current weapon and turns each throttled shot into impact fire, dents and a
' tracer.
Imports System.Runtime.InteropServices
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Partial Public Class GhostRider
    Inherits Script


    Partial Private Class TGhostRider
        ''' <summary>
        ''' The rider's own bike. Ramming runs only while the user sits in this exact vehicle,
        ''' compared by handle.
        ''' </summary>
        Public bike As Vehicle
        Private currentWeapon As Weapon
        Public entGrabbed As Entity
        ''' <summary>
        ''' 0 while winding up, 1 during the pull, and any other value for the hold. releaseGrab and
        ''' the hold branch both leave it at -1.
        ''' </summary>
        Private grabStage As Short
        ''' <summary>
        ''' Moment the pull stage began. The pull ends 200 ms after it unless the chain tip reaches
        ''' the target first.
        ''' </summary>
        Private grabPullStart As Date
        ''' <summary>
        ''' Ragdoll clip chosen at random for each grab and played on a grabbed ped from the pull
        ''' onward.
        ''' </summary>
        Private grabClip As String
        Private grabClipEnd As Double
        ''' <summary>
        ''' Sign of the per-tick clip step in the ping-pong, flipped each time grabClipTime passes a
        ''' bound.
        ''' </summary>
        Private grabClipDir As Short
        ''' <summary>
        ''' Current position in the grabbed ped's clip, clamped back to 0 or grabClipEnd when it
        ''' overshoots.
        ''' </summary>
        Private grabClipTime As Double
        ''' <summary>
        ''' True while the grab owns chainTarget and chainTipLeads. The owner resets them to
        ''' Vector3.Zero and False, once, in releaseGrab or in grabTick's last branch.
        ''' </summary>
        Private grabHoldsChain As Boolean
        ''' <summary>
        ''' Last entity the ramming rays hit. It is passed to the raycast as the entity to ignore.
        ''' </summary>
        Private rammedEntity As Entity
        ''' <summary>
        ''' Handles already rammed, so one entity isn't kicked again by later rays or ticks.
        ''' </summary>
        Private rammedHandles As List(Of Integer)
        ''' <summary>
        ''' Prop for the user's current weapon, rebuilt whenever the weapon's model hash changes.
        ''' </summary>
        Private gun As TWeaponProp
        ''' <summary>
        ''' Time of the last handled shot. gunTick ignores shots for 200 ms after it.
        ''' </summary>
        Private lastShotFx As Date
        ''' <summary>
        ''' Entity being lifted. liftEntity sets it and dropLiftedEntity clears it.
        ''' </summary>
        Public entityToLift As Entity
        ''' <summary>
        ''' Reset to Vector3.Zero both when a lift starts and when it is dropped.
        ''' </summary>
        Public liftEntFlightDir As Vector3
        ''' <summary>
        ''' Set to -1 when a lift starts.
        ''' </summary>
        Private throwStage As Short
        Private firstHoldTick As Boolean
        ''' <summary>
        ''' Effect handle for the lift, where -1 means none. dropLiftedEntity stops it only when it
        ''' is not -1.
        ''' </summary>
        Private liftFx As Integer


        ''' <summary>
        ''' Starts a grab on target. Any earlier grab is released first, so that target gets its
        ''' collision and visibility back. The chain is then aimed at the new target, and the user
        ''' faces it and plays the takedown clip whose progress grabTick watches.
        ''' </summary>
        Private Sub grabEntity(ByVal target As Entity)

            If THelper.Exists(entGrabbed) Then
                releaseGrab()
            End If

            entGrabbed = target
            ' Collision is switched off on each existing chain piece for the duration of the grab.
            For Each c As TChainPiece In chainPieces
                If THelper.Exists(c.chain) Then
                    THelper.setCollision(c.chain, False, True)
                End If
            Next
            ' Tasks are cleared immediately so the takedown clip starts now rather than after the
            ' current task.
            user.Task.ClearAllImmediately()
            THelper.anim_playPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 8.0, THelper.animFlags.normal, False)
            chainTipLeads = True
            ' chainTarget is only a snapshot here. grabTick refreshes it from the target's
            ' position every tick in stages 0 and 1.
            chainTarget = entGrabbed.Position

            grabHoldsChain = True
            ' Each ragdoll clip has its own turn point grabClipEnd for the ping-pong loop in grabTick.
            If GhostRider.rnd.NextDouble() < 0.5 Then
                grabClip = "electrocute_cuffed"
                grabClipEnd = 0.3
            Else
                grabClip = "on_fire_cuffed"
                grabClipEnd = 0.24
            End If
            ' The user turns to face the target along the flat direction to it, and grabTick keeps
            ' doing so during the wind-up.
            user.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(entGrabbed.Position - user.Position)))

            ' The walking style is swapped for the grab. releaseGrab sets move_m@brave when the
            ' grab ends, not whatever style was set before.
            Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_action@generic@core", 1.0)

            ' grabStage = 0 starts the wind-up stage in grabTick.
            grabStage = 0

            THelper.play3DSound(GhostRider.soundsPath & "ChainDrag.wav", user, False, 1.0, 150.0)

        End Sub

        ''' <summary>
        ''' Ends the current grab only if the target still exists. It stops the user's takedown clip
        ''' and restores the target's collision. A ped target is also detached, made visible and
        ''' ragdolled for 2000. If the target is already gone, nothing is reset here, and grabTick's
        ''' last branch frees the chain instead.
        ''' </summary>
        Private Sub releaseGrab()
            If THelper.Exists(entGrabbed) Then
                THelper.anim_stopPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 2.0)

                If THelper.isPed(entGrabbed) Then
                    entGrabbed.Detach()
                    entGrabbed.IsVisible = True
                    THelper.setPedToRagdoll(CType(entGrabbed, Ped), 2000, 2000, 0, True, True, False)
                End If
                THelper.setCollision(entGrabbed, True, True)
                Native.Function.Call(Hash.SET_PED_MOVEMENT_CLIPSET, user, "move_m@brave", 1.0)

                ' Checking the flag means the chain state is reset once, by whichever of
                ' releaseGrab or grabTick sees it first.
                If grabHoldsChain Then
                    grabHoldsChain = False
                    chainTipLeads = False
                    chainTarget = Vector3.Zero
                End If

                ' -1 falls to the hold branch in grabTick, but entGrabbed is cleared next, so that
                ' branch is not reached.
                grabStage = -1
                entGrabbed = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Runs once per tick. It first decides whether the chain is out or hidden. Then, unless
        ''' the chain is still extending or pulling in, it moves the grab through the wind-up (until
        ''' 0.16 of the takedown clip), the pull (until 200 ms pass or the tip is within 0.5 m) and
        ''' the hold, where the target is steered toward a point set by the attack mode.
        ''' </summary>
        Private Sub grabTick()
            ' Trying to enter a vehicle counts against chain mode, so the chain is hidden then.
            Dim veh As Vehicle = Native.Function.Call(Of Vehicle)(Hash.GET_VEHICLE_PED_IS_TRYING_TO_ENTER, user)
            ' The chain is released only in chain or stare mode, on foot, when isUnarmed(user) holds, and
            ' when not entering a vehicle. Otherwise it is hidden.
            If (attackMode = TAttackMode.penanceStare OrElse attackMode = TAttackMode.chain) AndAlso Not THelper.Exists(user.CurrentVehicle) AndAlso GhostRider.isUnarmed(user) AndAlso Not THelper.Exists(veh) Then
                releaseChain()
            Else
                hideChain()
            End If

            ' While releasingChain or chainPullingIn is set, the whole grab update is skipped and grabStage and chainTarget stay as
            ' they are.
            If Me.releasingChain OrElse Me.chainPullingIn Then
            Else
                ' A stare that has stopped executing ends the grab and drops the stare reference,
                ' so this runs once per stare.
                If (Me.currentStare IsNot Nothing) AndAlso (Not Me.currentStare.bExecute) Then
                    releaseGrab()
                    Me.currentStare = Nothing
                End If

                If THelper.Exists(entGrabbed) Then
                    If grabStage = 0 Then
                        ' The user keeps turning toward the target while the clip winds up.
                        user.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(entGrabbed.Position - user.Position)))
                        chainTarget = entGrabbed.Position
                        chainTipLeads = True

                        ' A clip that isn't playing is restarted, but only once 100 ms have passed
                        ' since the last play, so it is not restarted every tick.
                        If Not THelper.anim_isPlayingPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 1.0) Then
                            If THelper.timeSinceLastAnimPlay(user) > 100.0 Then
                                THelper.anim_playPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 8.0, THelper.animFlags.normal, False)
                            End If
                        Else
                            ' Past 0.16 of the clip, the grab moves to the pull stage, timed from
                            ' grabPullStart.
                            If THelper.anim_getAnimTime(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown") > 0.16 Then
                                grabStage = 1
                                grabPullStart = Now
                            End If
                        End If
                    ElseIf grabStage = 1 Then
                        Me.chainTarget = entGrabbed.Position
                        Me.chainTipLeads = True
                        ' A speed of 0.0001 all but freezes the user's clip in the pull pose while
                        ' the chain tip travels.
                        THelper.anim_setAnimSpeed(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 0.0001)
                        ' For example, if the tip is still 3 m away at 200 ms the pull ends
                        ' anyway, while a tip within 0.5 m ends it sooner.
                        If Now.Subtract(grabPullStart).TotalMilliseconds > 200.0 OrElse chainTip().Position.DistanceTo(entGrabbed.Position) < 0.5 Then
                            ' The clip jumps to 0.339 and resumes at normal speed, skipping the
                            ' part between the freeze point and the yank.
                            THelper.anim_setAnimTime(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 0.339)
                            THelper.anim_setAnimSpeed(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 1.0)

                            If THelper.isPed(entGrabbed) Then
                                THelper.anim_playPedAnim(CType(entGrabbed, Ped), "ragdoll@human", Me.grabClip, 8.0, THelper.animFlags.unk2_air, False)
                                THelper.playSoundFromEntity(-1, "Architect_Fall", entGrabbed, "FBI_HEIST_SOUNDSET")
                            End If

                            ' A ped seated in a vehicle has its tasks cleared at once, which takes
                            ' it out of the seat before the yank below moves it.
                            If THelper.isPed(entGrabbed) AndAlso THelper.Exists(CType(entGrabbed, Ped).CurrentVehicle) Then
                                CType(entGrabbed, Ped).Task.ClearAllImmediately()
                            End If

                            ' In stare mode the target keeps its collision.
                            If attackMode <> TAttackMode.penanceStare Then
                                THelper.setCollision(entGrabbed, False, True)
                            End If

                            ' The yank velocity is 20 times the gap. For example, a target 5 m
                            ' away is thrown at 100 m/s toward the user, and the hold stage takes
                            ' over next tick.
                            entGrabbed.Velocity = (user.Position - entGrabbed.Position) * 20.0F

                            grabStage = 2
                        End If
                    Else
                        ' The takedown clip is stopped once it passes halfway, so the user leaves
                        ' the takedown pose while holding.
                        If THelper.anim_isPlayingPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 1.0) Then
                            If THelper.anim_getAnimTime(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown") > 0.5 Then
                                THelper.anim_stopPedAnim(user, "melee@knife@streamed_core_fps", "plyr_knife_rear_takedown", 2.0)
                            End If
                        End If

                        ' Collision is switched off again on every hold tick outside stare mode.
                        If Me.attackMode <> TAttackMode.penanceStare Then
                            THelper.setCollision(Me.entGrabbed, False, True)
                        End If

                        If Me.attackMode = TAttackMode.penanceStare Then
                            ' For example, with maxLevel 100, a level above 33 and below 66 holds
                            ' the target 0.7 m in front. Any other level, or no stare at all,
                            ' holds it 2.3 m in front.
                            If (Me.currentStare IsNot Nothing) AndAlso Me.currentStare.level > Me.currentStare.maxLevel * 0.33 AndAlso Me.currentStare.level < Me.currentStare.maxLevel * 0.66 Then
                                Me.chainTarget = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.7F)
                            Else
                                Me.chainTarget = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2.3F)
                            End If
                            Me.chainTipLeads = True
                        ElseIf Me.attackMode = TAttackMode.chain Then
                            ' In chain mode the target hangs 3.5 m above and 1 m behind the user.
                            ' In any other mode chainTarget is left as it was.
                            Me.chainTarget = user.GetOffsetInWorldCoords(Vector3.RelativeBack * 1.0F + Vector3.RelativeTop * 3.5F)
                            Me.chainTipLeads = True
                        End If

                        If THelper.isPed(entGrabbed) Then
                            Dim ent As Ped = CType(Me.entGrabbed, Ped)
                            ' The pull is proportional to the distance from the spine bone to chainTarget.
                            ' At 2 m off it gives 10 m/s, and it eases as the gap closes.
                            ent.Velocity = (Me.chainTarget - ent.GetBoneCoord(Bone.SKEL_Spine2)) * 5.0F
                            ' The ped's yaw is the user's heading plus 130 degrees, and its pitch
                            ' and roll are zeroed every tick.
                            ent.Rotation = New Vector3(0.0F, 0.0F, user.Heading + 130.0F)
                            ' The clip loop stops once a stare reaches 85% of maxLevel with a
                            ' non-zero finishStep, leaving the clip where it is.
                            If (Me.currentStare Is Nothing) OrElse Me.currentStare.level < Me.currentStare.maxLevel * 0.85 OrElse Me.currentStare.finishStep = 0 Then
                                If Not THelper.anim_isPlayingPedAnim(Me.entGrabbed, "ragdoll@human", Me.grabClip, 1.0) Then
                                    If THelper.timeSinceLastAnimPlay(Me.entGrabbed) > 100.0 Then
                                        THelper.anim_playPedAnim(CType(Me.entGrabbed, Ped), "ragdoll@human", Me.grabClip, 8.0, THelper.animFlags.unk2_air, False)
                                    End If
                                Else
                                    ' The clip time ping-pongs between 0 and grabClipEnd in steps of 0.002
                                    ' per tick, and grabClipDir gives the direction. With grabClipEnd at 0.3, one
                                    ' sweep takes 150 ticks.
                                    If Me.grabClipTime > Me.grabClipEnd OrElse Me.grabClipTime < 0.0 Then
                                        Me.grabClipDir = CShort(Me.grabClipDir * -1)
                                        THelper.anim_setAnimTime(Me.entGrabbed, "ragdoll@human", Me.grabClip, Me.grabClipEnd)
                                        If Me.grabClipTime < 0.0 Then
                                            Me.grabClipTime = 0.0
                                        ElseIf Me.grabClipTime > Me.grabClipEnd Then
                                            Me.grabClipTime = Me.grabClipEnd
                                        End If
                                    End If

                                    Me.grabClipTime += 0.002 * Me.grabClipDir
                                    THelper.anim_setAnimSpeed(Me.entGrabbed, "ragdoll@human", Me.grabClip, 1.0)
                                    THelper.anim_setAnimTime(Me.entGrabbed, "ragdoll@human", Me.grabClip, Me.grabClipTime)
                                End If
                            End If
                        Else
                            ' Targets that are not peds are steered by their origin rather than a
                            ' spine bone, with the same gain of 5.
                            Me.entGrabbed.Velocity = (Me.chainTarget - Me.entGrabbed.Position) * 5.0F
                        End If
                        ' grabStage set to 2 lasts one tick. Any value other than 0 or 1 takes this hold
                        ' branch, so -1 keeps the target held until releaseGrab runs.
                        Me.grabStage = -1
                    End If
                ElseIf Me.grabHoldsChain Then
                    Me.grabHoldsChain = False
                    Me.chainTipLeads = False
                    Me.chainTarget = Vector3.Zero
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the prop of the last chain piece, which the pull stage measures against the
        ''' target's position.
        ''' </summary>
        Private Function chainTip() As Prop
            ' This is the chain tip. removeChain lets go what the chain holds, and hideChain waits for a
            ' chain attack to end, so no grab, lift or attack reads it once the chain is gone.
            Return chainPieces(chainPieces.Count - 1).chain
        End Function

        Private Function chainBase() As Prop
            ' This is the second piece, or the first when chainPieceCount is 1. With chainPieceCount at 0 the index is -1
            ' and the call throws.
            Return chainPieces(System.Math.Min(1, GhostRider.chainPieceCount - 1)).chain
        End Function

        ''' <summary>
        ''' Runs while ramming is enabled and the user rides the bike at more than 30 m/s. Each tick
        ''' it casts a grid of rays from just above the bike's nose to points ahead. Each new entity
        ''' hit gets sounds, a blast effect and a kick away from the bike's path.
        ''' </summary>
        Private Sub rammingTick()
            If Not GhostRider.bEnableRamming Then
            Else
                ' Each entity is rammed at most once until rammedHandles is cleared, which happens whenever
                ' mGhostRiderPedModelTimer is a multiple of 1000.
                If GhostRider.mGhostRiderPedModelTimer Mod 1000 = 0 Then
                    rammedHandles.Clear()
                End If
                ' Handles are compared so the check passes only for this bike, not for any vehicle
                ' the user drives.
                If THelper.Exists(bike) AndAlso THelper.Exists(user.CurrentVehicle) AndAlso user.CurrentVehicle.Handle = bike.Handle Then
                    If bike.Velocity.Length() > 30.0F Then
                        Dim j As Double = -1.0
                        Dim reach As Double
                        Dim k As Double
                        Dim forwardDir As Vector3
                        Dim headingRot As Vector3
                        Dim hit As RaycastResult
                        ' j steps through -1, 0 and 1 for the height of each ray's end, and k
                        ' steps from -5 to 5 for sideways offsets, giving 33 rays per tick.
                        Do While j <= 1.0
                            k = -5.0
                            Do While k <= 5.0
                                ' forwardDir follows the bike's actual motion, while sideDir comes
                                ' from its heading, so a sliding bike sweeps along its travel but
                                ' spreads across its facing.
                                forwardDir = Vector3.Normalize(bike.Velocity)
                                headingRot = THelper.directionToRotation(THelper.HeadingToDirection(bike.Heading), 0.0)
                                headingRot.Y = 0.0F
                                ' Adding 90 to the yaw of the heading rotation, with Y zeroed,
                                ' gives a flat direction perpendicular to the heading.
                                Dim sideDir As Vector3 = headingRot + New Vector3(0.0F, 0.0F, 90.0F)
                                sideDir.Y = 0.0F
                                sideDir = THelper.RotationToDirection(sideDir)

                                ' Reach scales with speed and is clamped between 3 and 12. For
                                ' example, at 31 m/s it is 10.85, and from about 34.3 m/s on it
                                ' stays at 12.
                                reach = System.Math.Min(12.0, System.Math.Max(3.0, bike.Speed * 0.35))

                                ' rammedEntity, the entity hit last, is excluded from the ray.
                                hit = World.Raycast(bike.GetOffsetInWorldCoords(Vector3.RelativeTop + Vector3.RelativeFront), bike.Position + forwardDir * CSng(reach) + sideDir * CSng(k) + Vector3.WorldUp * CSng(j), IntersectOptions.Everything, Me.rammedEntity)
                                ' Hits on the user, on the bike, or on an entity already in
                                ' rammedHandles are ignored.
                                If hit.DitHitEntity AndAlso hit.HitEntity.Handle <> user.Handle AndAlso hit.HitEntity.Handle <> bike.Handle AndAlso Me.rammedHandles.Contains(hit.HitEntity.Handle) = False Then
                                    Me.rammedHandles.Add(hit.HitEntity.Handle)
                                    Me.rammedEntity = hit.HitEntity
                                    ' fxScale sets the blast size: 0.8 for vehicles and 0.5 for
                                    ' peds and other entities.
                                    Dim fxScale As Double = 0.5
                                    If THelper.isVehicle(Me.rammedEntity) Then
                                        THelper.playSoundFromEntity(-1, "CRASH", Me.rammedEntity, "NIGEL_03_SOUNDSET")
                                        THelper.playSoundFromEntity(-1, "Explosion_02", Me.rammedEntity, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                                        fxScale = 0.8
                                    ElseIf THelper.isPed(Me.rammedEntity) Then
                                        Dim ped As Ped = CType(Me.rammedEntity, Ped)
                                        ' Peds are ragdolled, take 50 damage and scream.
                                        THelper.setPedToRagdoll(ped, 1000, 1000, 0, True, True, False)
                                        THelper.damagePed(ped, 50, 1)
                                        THelper.playSoundFromEntity(-1, "Architect_Fall", ped, "FBI_HEIST_SOUNDSET")
                                        THelper.playScream(ped)
                                        fxScale = 0.5
                                    Else
                                        THelper.playSoundFromEntity(-1, "CRASH", Me.rammedEntity, "PAPARAZZO_03A")
                                    End If
                                    THelper.ptfx_triggerOnEntity(Me.rammedEntity, "ent_ray_ch2_farm_exp", "des_farmhouse", Vector3.RelativeBottom, Vector3.Zero, fxScale)
                                    ' linePoint lies on the bike's heading line at the hit entity's
                                    ' distance. pushDir points from there to the entity, so the
                                    ' kick pushes it off the path and upward.
                                    Dim linePoint As Vector3 = bike.Position + THelper.HeadingToDirection(bike.Heading) * Me.rammedEntity.Position.DistanceTo(bike.Position)
                                    Dim pushDir As Vector3 = Vector3.Normalize(Me.rammedEntity.Position - linePoint)
                                    ' The kick is applied twice: 5 up plus 5 sideways is added to
                                    ' velocity, and the same vector is applied again as a force at
                                    ' an offset point.
                                    Me.rammedEntity.Velocity += Vector3.WorldUp * 5.0F + pushDir * 5.0F
                                    Me.rammedEntity.ApplyForce(Vector3.WorldUp * 5.0F + pushDir * 5.0F, Vector3.WorldNorth + Vector3.WorldEast)
                                End If

                                k += 1.0
                            Loop
                            j += 1.0
                        Loop
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs once per tick. It forces an endless clip, keeps a small flame on the weapon's
        ''' muzzle bone, and keeps a hidden pre-started effect following the muzzle. While the user
        ''' shoots, at most once every 200 ms, it turns the shot into shotgun knockback for the
        ''' player, fire at the impact point and a tracer from the muzzle.
        ''' </summary>
        Private Sub gunTick()
            Dim muzzlePos As Vector3
            Me.currentWeapon = Me.user.Weapons.Current

            Native.Function.Call(Hash.SET_PED_INFINITE_AMMO_CLIP, Me.user, True)


            ' A new prop is built when none exists or the held weapon's model hash differs. The
            ' old muzzle flame is stopped so only one stays on the weapon.
            If (Me.gun Is Nothing) OrElse (Me.gun.hash <> Me.currentWeapon.Model.Hash) Then
                Me.gun = New TWeaponProp(Me.user)

                If Me.muzzleFx <> -1 Then
                    THelper.ptfx_stop(Me.muzzleFx)
                    Me.muzzleFx = -1
                End If

                If Me.gun.isOk() AndAlso Me.gun.gunObj.GetBoneIndex("gun_muzzle") > -1 Then
                    ' The flame sits 0.05 back along the bone's X axis and is turned 180 degrees
                    ' about X.
                    Me.muzzleFx = THelper.ptfx_startOnEntityBone(Me.gun.gunObj, "ent_ray_heli_aprtmnt_h_fire", "core", Me.gun.gunObj.GetBoneIndex("gun_muzzle"), New Vector3(-0.05F, 0.0F, 0.0F), New Vector3(180.0F, 0.0F, 0.0F), 0.025)
                End If
            End If


            ' When unarmed, all muzzle and shot handling is skipped.
            If Me.currentWeapon.Hash <> WeaponHash.Unarmed Then
                Dim muzzleBone As Integer = -1
                If Me.gun IsNot Nothing AndAlso THelper.Exists(Me.gun.gunObj) Then
                    muzzlePos = THelper.getEntityBoneCoord(Me.gun.gunObj, "gun_muzzle")
                    muzzleBone = Me.gun.gunObj.GetBoneIndex("gun_muzzle")
                    ' muzzleFxPool keeps one pre-started effect at alpha 0 near the muzzle, and it is
                    ' refilled whenever muzzleFxPool is empty.
                    If GhostRider.muzzleFxPool.Count = 0 Then
                        If Me.gun.gunObj.GetBoneIndex("gun_muzzle") > -1 Then
                            ' The pooled effect lives on remoteProp at the muzzle's offset from
                            ' it, with a random scale from 0.035 up to 0.085.
                            Dim fxId As Integer = THelper.ptfx_startOnEntity(GhostRider.remoteProp, "ent_ray_heli_aprtmnt_h_fire", "core", GhostRider.remoteProp.GetOffsetFromWorldCoords(muzzlePos), Vector3.Zero, 0.035 + GhostRider.rnd.NextDouble() * 0.05)
                            THelper.ptfx_setAlpha(fxId, 0.0)
                            GhostRider.muzzleFxPool.Add(fxId)
                        End If
                    End If
                    For Each i As Integer In GhostRider.muzzleFxPool
                        ' Each pooled effect is moved to the muzzle's current offset from
                        ' remoteProp every tick, so it starts from the right place when used.
                        THelper.ptfx_setOffset(i, GhostRider.remoteProp.GetOffsetFromWorldCoords(muzzlePos), Vector3.Zero)
                    Next
                End If
                ' Shots within 200 ms of the last handled one are skipped, so automatic fire gets
                ' effects at most five times a second.
                If Now.Subtract(Me.lastShotFx).TotalMilliseconds >= 200.0 Then

                    If Me.user.IsShooting Then

                        Me.lastShotFx = Now

                        If Me.gun.isOk() Then
                            ' Shotgun knockback applies only to the player character and uses a 30
                            ' m ray from the gameplay camera that ignores the user.
                            If Me.user.Handle = Game.Player.Character.Handle AndAlso (Me.currentWeapon.Hash = WeaponHash.SawnOffShotgun OrElse Me.currentWeapon.Hash = WeaponHash.PumpShotgun OrElse Me.currentWeapon.Hash = WeaponHash.HeavyShotgun OrElse Me.currentWeapon.Hash = WeaponHash.DoubleBarrelShotgun OrElse Me.currentWeapon.Hash = WeaponHash.BullpupShotgun OrElse Me.currentWeapon.Hash = WeaponHash.AssaultShotgun) Then
                                Dim result As RaycastResult = World.Raycast(GameplayCamera.Position, GameplayCamera.Position + GameplayCamera.Direction * 30.0F, IntersectOptions.Everything, Me.user)
                                If result.DitHitEntity Then
                                    If THelper.isPed(result.HitEntity) Then
                                        THelper.setPedToRagdoll(CType(result.HitEntity, Ped), 1000, 1000, 0, True, True, False)
                                    ElseIf THelper.isVehicle(result.HitEntity) Then
                                        Dim offsetZ As Double = -0.5
                                        ' offsetZ takes -0.5, -0.25, 0, 0.25 and 0.5, so five
                                        ' dents stack vertically on the side facing the user, 2 m
                                        ' from the vehicle's origin.
                                        While offsetZ <= 0.5
                                            Dim dentPos As Vector3 = result.HitEntity.Position + Vector3.Normalize(Me.user.Position - result.HitEntity.Position) * 2.0F
                                            dentPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, result.HitEntity, dentPos.X, dentPos.Y, dentPos.Z + offsetZ)
                                            Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, result.HitEntity, dentPos.X, dentPos.Y, dentPos.Z, 200.0, 200.0, 1)
                                            offsetZ += 0.25
                                        End While
                                    End If

                                    ' The push is 15 along the camera direction, scaled down
                                    ' linearly with distance from the user and by the entity's
                                    ' mass coefficient. For example, at 15 m it is 15 × 0.5 = 7.5
                                    ' times that coefficient.
                                    result.HitEntity.ApplyForce((GameplayCamera.Direction * 15.0F) * (1.0F - result.HitEntity.Position.DistanceTo(Me.user.Position) / 30.0F) * CSng(THelper.getMassCoef(result.HitEntity)), Vector3.WorldNorth + Vector3.WorldEast)
                                End If
                            End If
                            ' muzzleBone > -1 means the gun has a muzzle bone, and muzzlePos is only
                            ' assigned in that case.
                            If muzzleBone > -1 Then
                                If GhostRider.createRemoteProp() Then
                                    Dim impactPos As Vector3 = Vector3.Zero
                                    Dim impactOut As New OutputArgument()
                                    ' A false result leaves impactPos at Vector3.Zero, which skips
                                    ' all impact effects below.
                                    If Native.Function.Call(Of Boolean)(Hash.GET_PED_LAST_WEAPON_IMPACT_COORD, Me.user, impactOut) Then
                                        impactPos = impactOut.GetResult(Of Vector3)()
                                    End If
                                    If impactPos <> Vector3.Zero Then
                                        Dim direction As Vector3 = Vector3.Normalize(impactPos - muzzlePos)
                                        ' A 0.2 m ray through the impact point, along the shot
                                        ' direction, finds which entity was hit, if any.
                                        Dim impactHit As RaycastResult = World.Raycast(impactPos - direction * 0.1F, impactPos + direction * 0.1F, IntersectOptions.Everything)
                                        If impactHit.DitHitEntity Then
                                            If THelper.isPed(impactHit.HitEntity) Then
                                                Dim boneOut As New OutputArgument()
                                                Dim boneIndex As Integer
                                                ' The reported bone is cleared after it is read, so
                                                ' a later shot does not reuse it.
                                                If Native.Function.Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, impactHit.HitEntity, boneOut) Then
                                                    boneIndex = boneOut.GetResult(Of Integer)()
                                                    Native.Function.Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, impactHit.HitEntity)
                                                Else
                                                    ' The upper spine is used when no last damage
                                                    ' bone is reported.
                                                    boneIndex = Bone.SKEL_Spine3
                                                End If
                                                ' Both entity fire effects get a random scale from
                                                ' 0.1 to 0.3 and are handed to TTempPTFX together
                                                ' with the hit entity and 5000.
                                                Dim fx As New GhostRider.TTempPTFX(THelper.ptfx_startOnPedBone(impactHit.HitEntity, boneIndex, "ent_ray_meth_fires", "core", Vector3.Zero, Vector3.Zero, 0.1 + GhostRider.rnd.NextDouble() * 0.2), impactHit.HitEntity, 5000, -1.0, -1.0)
                                                THelper.ptfx_setAlpha(fx.fxid, 2.0)
                                            Else
                                                ' This effect is placed 0.051 past the impact point
                                                ' along the shot, in the hit entity's local frame.
                                                Dim fx As New GhostRider.TTempPTFX(THelper.ptfx_startOnEntity(impactHit.HitEntity, "ent_ray_meth_fires", "core", impactHit.HitEntity.GetOffsetFromWorldCoords(impactPos + direction * 0.051F), Vector3.Zero, 0.1 + GhostRider.rnd.NextDouble() * 0.2), impactHit.HitEntity, 5000, -1.0, -1.0)
                                                THelper.ptfx_setAlpha(fx.fxid, 2.0)
                                            End If
                                            Native.Function.Call(Hash.START_ENTITY_FIRE, impactHit.HitEntity)
                                        Else
                                            ' With no entity hit, the fire is anchored to
                                            ' remoteProp at the impact point, and three scorch
                                            ' decals mark the surface.
                                            Dim fx As New GhostRider.TTempPTFX(THelper.ptfx_startOnEntity(GhostRider.remoteProp, "ent_ray_meth_fires", "core", GhostRider.remoteProp.GetOffsetFromWorldCoords(impactPos), Vector3.Zero, 0.1 + GhostRider.rnd.NextDouble() * 0.2), Nothing, 5000, -1.0, -1.0)
                                            THelper.ptfx_setAlpha(fx.fxid, 2.0)
                                            THelper.addDecal(impactPos, THelper.TDecalTypes.burn2, 2.0, 2.0, 20.0, 1.0, 0.1, 0.1, 0.1)
                                            THelper.addDecal(impactPos, THelper.TDecalTypes.burn4, 2.5, 2.5, 20.0, 1.0, 0.1, 0.1, 0.1)
                                            THelper.addDecal(impactPos, THelper.TDecalTypes.bang_concrete_bang, 1.0, 1.0, 20.0, 1.0, 0.1, 0.1, 0.1)
                                        End If
                                        ' A hit vehicle also gets one dent 2 m from its origin
                                        ' toward the user.
                                        If THelper.Exists(impactHit.HitEntity) AndAlso THelper.isVehicle(impactHit.HitEntity) Then
                                            Dim dentPos As Vector3 = impactHit.HitEntity.Position + Vector3.Normalize(Me.user.Position - impactHit.HitEntity.Position) * 2.0F
                                            dentPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, impactHit.HitEntity, dentPos.X, dentPos.Y, dentPos.Z)
                                            Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, impactHit.HitEntity, dentPos.X, dentPos.Y, dentPos.Z, 200.0, 200.0, 1)
                                        End If
                                        ' A small blast, scaled 0.2 to 0.3, plays at the impact
                                        ' point for every handled shot that has an impact.
                                        THelper.ptfx_triggerOnEntity(GhostRider.remoteProp, "ent_ray_ch2_farm_exp", "des_farmhouse", GhostRider.remoteProp.GetOffsetFromWorldCoords(impactPos), New Vector3(0.0F, -90.0F, 0.0F), 0.2 + GhostRider.rnd.NextDouble() * 0.1)
                                        ' The hidden muzzle effect made earlier is handed to TTempFx
                                        ' with the impact and muzzle points and taken out of muzzleFxPool,
                                        ' so the next tick starts a fresh one. muzzleFxPool is never empty
                                        ' here: muzzleBone > -1 means the muzzle bone exists, so muzzleFxPool was
                                        ' refilled above.
                                        Dim tracer As New GhostRider.TTempFx(GhostRider.muzzleFxPool(0), impactPos, muzzlePos)
                                        GhostRider.muzzleFxPool.RemoveAt(0)
                                    End If
                                End If
                            End If
                        Else
                            ' gun is rebuilt next tick.
                            Me.gun = Nothing
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts lifting ent by way of the grab. Any earlier lift is released and dropped first,
        ''' and the entity is freed from its tasks and any attachment. grabEntity then handles the
        ''' chain and clip, and throwStage, liftEntFlightDir and firstHoldTick are reset for the new
        ''' lift.
        ''' </summary>
        Public Sub liftEntity(ByVal ent As Entity)
            If THelper.Exists(entityToLift) Then
                releaseGrab()
                dropLiftedEntity()
            End If

            entityToLift = ent
            If THelper.isPed(entityToLift) Then
                CType(entityToLift, Ped).Task.ClearAllImmediately()
            End If
            ' The entity is detached before grabEntity grabs it.
            entityToLift.Detach()
            throwStage = -1
            grabEntity(ent)
            liftEntFlightDir = Vector3.Zero
            firstHoldTick = True
        End Sub

        ''' <summary>
        ''' Undoes a lift. The entity is detached, its alpha and visibility are restored, its
        ''' collision is turned on, and a ped is ragdolled. The shared chain values are reset even
        ''' when the entity no longer exists.
        ''' </summary>
        Private Sub dropLiftedEntity()
            If THelper.Exists(entityToLift) Then
                entityToLift.Detach()
                Native.Function.Call(Hash.RESET_ENTITY_ALPHA, entityToLift)
                entityToLift.IsVisible = True
                THelper.setCollision(entityToLift, True, True)
                If THelper.isPed(entityToLift) Then
                    THelper.setPedToRagdoll(CType(entityToLift, Ped), 1000, 1000, 0, True, True, False)
                End If
                ' The native is called with the user, so the dropped entity and the user don't
                ' collide.
                Native.Function.Call(Hash.SET_ENTITY_NO_COLLISION_ENTITY, entityToLift, user, True)
            End If
            If liftFx <> -1 Then
                THelper.ptfx_stop(liftFx)
            End If
            entityToLift = Nothing
            chainTarget = Vector3.Zero
            chainTipLeads = False
            ' chainSpeed goes back to 1.0 here, and liftEntity itself does not change it.
            chainSpeed = 1.0
            liftEntFlightDir = Vector3.Zero
        End Sub


    End Class

End Class
