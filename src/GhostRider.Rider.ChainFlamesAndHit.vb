' Runs two staged chain attacks for the user ped and ticks a list of flame objects that all
' instances share. Each call to chainFlamesAttack or chainHitAttack moves its attack on by one
' step, branching on chainAttackStage and timing each stage from chainStageTime. Stage 0 plays a
' throw anim until it passes 0.22 or 2000 ms, stage 1 waits 350 ms, and stage 2 pulls the target
' towards a hold point offset from the user. The flames attack then holds the burning target in
' stage 3 for 5000 ms before damaging and releasing it, while the hit attack flings the target and
' finishes in stage 2. Both methods share holdAnimTime, holdOffset and throwDir, write
' chainTarget, chainSpeed and chainTipLeads, collect effect handles in chainAttackFx, and clear
' attacking and chainAttacking when they finish or lose the target.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class GhostRider
    Inherits Script

    Private Partial Class TGhostRider
        ''' <summary>
        ''' Unit vector from the target towards the hold point, fixed on the call that ends stage 0;
        ''' only chainHitAttack pushes along it afterwards.
        ''' </summary>
        Private throwDir As Vector3
        ''' <summary>
        ''' Throw anim time taken when stage 0 ends. Stage 2 lowers it on each call and writes it
        ''' back while it is above 0, which winds the user's pose backwards.
        ''' </summary>
        Private holdAnimTime As Double
        ''' <summary>
        ''' Hold point in the user's local space. Stages 2 and 3 convert it with
        ''' GetOffsetInWorldCoords on every call, so the held target follows the user as the user
        ''' turns.
        ''' </summary>
        Private holdOffset As Vector3
        ''' <summary>
        ''' Shared, so flamesTick on any one TGhostRider ticks the entries from every instance.
        ''' </summary>
        Private Shared flameList As List(Of flame) = New List(Of flame)

        Private Sub chainFlamesAttack()
            ' If the target is lost at any stage, the attack resets: the user is unfrozen and the
            ' effects started so far are stopped, as at the end of the hold.
            If Not Exists(target) Then
                chainAttacking = False
                attacking = False
                chainSpeed = 1
                chainTarget = Vector3.Zero
                chainTipLeads = False
                anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)
                anim_stopPedAnim(user, "move_action@mp_female@unarmed@core", "idle", 2)
                user.FreezePosition = False
                ' Every handle in chainAttackFx is passed to ptfx_stop here, with no check for -1.
                For Each effect As Integer In chainAttackFx
                    ptfx_stop(effect)
                Next
            Else
                ' Stage 0 is the grab. The chain is aimed at the target's current position on
                ' every call, so it follows a moving target until the throw anim reaches the grab
                ' point.
                If chainAttackStage = 0 Then
                    chainTarget = target.Position
                    chainSpeed = 1.5
                    chainTipLeads = True
                    ' The user stays frozen for the whole attack. The end of stage 3 and the
                    ' lost-target path are where the freeze is lifted.
                    user.FreezePosition = True
                    ' The throw anim is restarted only while it is not playing and less than 2000
                    ' ms have passed since chainStageTime. Past 2000 ms the next branch takes over even if the
                    ' anim never reached 0.22, so the grab cannot stall.
                    If Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1) AndAlso Now.Subtract(chainStageTime).TotalMilliseconds < 2000 Then
                        ' The 100 ms gap since the last anim play stops ClearAll and a fresh play
                        ' from running on back-to-back calls while the anim is still starting.
                        If timeSinceLastAnimPlay(user) > 100 Then
                            user.Task.ClearAll()
                            anim_playPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 8, animFlags.normal, False)
                        End If
                    ElseIf anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward") > 0.22 OrElse Now.Subtract(chainStageTime).TotalMilliseconds > 2000 Then
                        ' Slowing the anim to 0.1 holds the user near the throw pose. holdAnimTime keeps
                        ' this anim time, and stage 2 winds it back by 0.0055 per call. For
                        ' example, from 0.25 it reaches 0 after about 45 calls.
                        anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.1)
                        If isPed(target) Then
                            ' A ped gets a one-shot blood burst and a looping blood effect, whose
                            ' handle joins chainAttackFx so it can be stopped later. It also gets
                            ' a pain sound, a fall sound and 2000 ms of ragdoll.
                            ptfx_triggerOnEntity(Me.target, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1)
                            ptfx_setAlpha(-1, 10)
                            chainAttackFx.Add(ptfx_startOnEntity(Me.target, "ent_sht_blood", "core", Vector3.Zero, Vector3.Zero, 1))
                            playPainSound(CType(Me.target, Ped), TPainType.pain_long)
                            playSoundFromEntity(-1, "Architect_Fall", Me.target, "FBI_HEIST_SOUNDSET")
                            setPedToRagdoll(CType(Me.target, Ped), 2000, 2000, 0, True, True, False)
                            setEntityProofs(Me.target, False, True, True, False, False, False, False, False)
                            Native.Function.Call(Hash.STOP_ENTITY_FIRE, target)
                            ' The ped stays invincible through the hold. In this method the flag
                            ' is cleared only at the end of stage 3.
                            Me.target.IsInvincible = True
                        ElseIf isVehicle(target) Then
                            ptfx_triggerOnEntity(Me.target, "ent_ray_big_drill_start_sparks", "des_bigjobdrill", Vector3.Zero, Vector3.Zero, 1.5)
                            playSoundFromEntity(-1, "FIB3A_LAND_FROM_HEIGHT_MASTER", Me.target, "")
                        Else
                            ptfx_triggerOnEntity(target, "ent_dst_rocks_small", "core", Vector3.Zero, Vector3.Zero, 1)
                        End If
                        ' A small push away from the user, applied at a point offset north-east of
                        ' the centre, so the target jolts and turns a little as it is hooked.
                        target.ApplyForce(Vector3.Normalize(target.Position - user.Position) * 1.5, Vector3.WorldNorth * 0.25 + Vector3.WorldEast * 0.25)
                        holdAnimTime = anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward")
                        ' For a vehicle the point moves forward by half the model's Y dimension
                        ' and up by 0.3 of it. For example, Y = 4 gives 2.5 + 2 = 4.5 forward and
                        ' 0.45 + 1.2 = 1.65 up.
                        holdOffset = Vector3.RelativeRight * 0.2 + Vector3.RelativeTop * 0.45 + Vector3.RelativeFront * 2.5
                        If isVehicle(Me.target) Then
                            holdOffset += Vector3.RelativeFront * Me.target.Model.GetDimensions().Y * 0.5 + Vector3.RelativeTop * Me.target.Model.GetDimensions().Y * 0.3
                        End If
                        throwDir = Vector3.Normalize(user.GetOffsetInWorldCoords(holdOffset) - Me.target.Position)
                        chainStageTime = Now
                        chainAttackStage = 1
                    Else
                        ' Before 0.22 and within 2000 ms, the anim runs at 1.2 so that it reaches
                        ' the grab point sooner.
                        anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                    End If
                ElseIf chainAttackStage = 1 Then
                    ' Stage 1 is a 350 ms pause. The chain settings from stage 0 stay as they are.
                    If Now.Subtract(chainStageTime).TotalMilliseconds > 350 Then
                        chainStageTime = Now
                        chainAttackStage = 2
                    End If
                ElseIf chainAttackStage = 2 Then
                    ' Stage 2 is the pull. The chain aims at the hold point at speed 3, and the
                    ' tip leads.
                    chainTarget = user.GetOffsetInWorldCoords(holdOffset)
                    chainTipLeads = True
                    chainSpeed = 3
                    holdAnimTime -= 0.0055
                    If holdAnimTime > 0 Then anim_setAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", holdAnimTime)
                    If isPed(target) Then
                        ' A dead ped is put back into 1000 ms of ragdoll on every call, while a
                        ' live one keeps playing the long pain sound.
                        If target.IsAlive = False Then
                            setPedToRagdoll(CType(target, Ped), 1000, 1000, 0, True, True, False)
                        Else
                            playPainSound(CType(target, Ped), TPainType.pain_long)
                        End If
                    End If
                    ' The velocity scales with the gap to the chain tip, so the target eases in as
                    ' it closes. For example, 0.5 m away gives 5 m/s towards the tip.
                    target.Velocity = (chainTip().Position - target.Position) * 10
                    ' After 1000 ms of pulling the burn begins. The steps in this block run only
                    ' once, on the call that sets stage 3.
                    If Now.Subtract(chainStageTime).TotalMilliseconds > 1000 Then
                        chainAttackStage = 3
                        chainStageTime = Now
                        If isVehicle(target) AndAlso (target.Model.IsHelicopter OrElse target.Model.IsPlane) Then
                            Native.Function.Call(CType(&HF19D095E42D430CCUL, Hash), target, 1, 1)
                        End If
                        anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)
                        ' Three flames are attached to the user's head bone at 0.15, 1.2 and 2.5
                        ' along Y. Their scale grows from 2.25 to 3.5 to 5 and their tilt falls
                        ' from 90 to 80 to 75, which builds one stream, and a fire ring follows at
                        ' a near-zero scale.
                        chainAttackFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 0.15, 0), New Vector3(0, 90, 90), 2.25))
                        chainAttackFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 1.2, 0), New Vector3(0, 90, 80), 3.5))
                        chainAttackFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_sht_flame", "core", New Vector3(0, 2.5, 0), New Vector3(0, 90, 75), 5))
                        chainAttackFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "ent_amb_fire_ring", "core", New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.001))
                        ' The target's drip and train fire effects also go into chainAttackFx, so
                        ' the end of stage 3 stops them with the user's flames.
                        chainAttackFx.Add(ptfx_startOnEntity(target, "scr_sol1_fire_drip", "scr_martin1", New Vector3(0, 0, -0.1), New Vector3(0, 0, 0), 1))
                        chainAttackFx.Add(ptfx_startOnEntity(target, "scr_ojdg4_train_fire", "scr_oddjobtraffickingair", New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.35))
                        ' This sets the alpha of the last handle in chainAttackFx, which is the train fire
                        ' started just above. Adding another effect after it would change which
                        ' one gets the alpha.
                        ptfx_setAlpha(chainAttackFx(chainAttackFx.Count - 1), 100)
                        setEntityProofs(Me.target, False, True, True, False, False, False, False, False)
                        Native.Function.Call(Hash.STOP_ENTITY_FIRE, target)
                        Me.target.IsInvincible = True
                        user.Task.LookAt(target)
                        If isPed(target) Then
                            playScream(CType(target, Ped))
                            ' Ragdoll is switched off and the ped's tasks cleared at once, so the
                            ' on_fire anim, played with flag value 9, can run on the held ped.
                            CType(target, Ped).CanRagdoll = False
                            CType(target, Ped).Task.ClearAllImmediately()
                            anim_playPedAnim(CType(target, Ped), "ragdoll@human", "on_fire", 8, CType(9, animFlags), False)
                        End If
                    End If
                ElseIf chainAttackStage = 3 Then
                    ' Stage 3 is the hold. The chain keeps the target at the hold point at speed 1
                    ' for 5000 ms, counted from chainStageTime.
                    chainTarget = user.GetOffsetInWorldCoords(holdOffset)
                    chainTipLeads = True
                    chainSpeed = 1
                    user.Task.LookAt(target)
                    ' The idle anim is restarted with the same 100 ms guard, which keeps the
                    ' frozen user in a standing pose while holding.
                    If Not anim_isPlayingPedAnim(user, "move_action@mp_female@unarmed@core", "idle", 1) Then
                        If timeSinceLastAnimPlay(user) > 100 Then
                            anim_playPedAnim(user, "move_action@mp_female@unarmed@core", "idle", 6, animFlags.repeat, False)
                        End If
                    End If
                    If isPed(target) Then
                        setEntityProofs(target, False, True, True, False, False, False, False, False)
                        anim_setAnimSpeed(CType(target, Ped), "ragdoll@human", "on_fire", 1.5)
                        ' At speed 1.5, on_fire runs from 0.104 to 0.349 and then jumps back, so
                        ' only that slice of the anim plays, in a loop, for as long as the hold
                        ' lasts.
                        If anim_getAnimTime(CType(target, Ped), "ragdoll@human", "on_fire") > 0.349 Then
                            anim_setAnimTime(CType(target, Ped), "ragdoll@human", "on_fire", 0.104)
                        End If
                    End If
                    ' Below 350 health, targetAlpha drops by 1 on every 10th mGhostRiderPedModelTimer. The player
                    ' character never gets this call.
                    If isPed(target) AndAlso target.Health < 350 Then
                        ' For example, with the timer at 0, 10, 20 and so on, targetAlpha falls by
                        ' one step on each of those values and nowhere between them.
                        If mGhostRiderPedModelTimer Mod 10 = 0 Then
                            targetAlpha -= 1
                            If target.Handle <> Game.Player.Character.Handle Then Native.Function.Call(Hash.SET_ENTITY_ALPHA, target, CInt(targetAlpha))
                        End If
                    End If
                    ' Unlike stage 2 there is no multiplier here. A target 2 m from the hold point
                    ' is moved at 2 m/s, which gives a slower, floating hold.
                    target.Velocity = user.GetOffsetInWorldCoords(holdOffset) - target.Position
                    ' Smoke and vehicle damage fire only on every 100th mGhostRiderPedModelTimer.
                    If mGhostRiderPedModelTimer Mod 100 = 0 Then
                        ' sizeMult scales the smoke to the target. For example, a vehicle whose
                        ' dimension vector has length 5 gives 1.5 and smoke at 0.525, an object of
                        ' length 5 gives 1.0, and a ped keeps 1.
                        Dim sizeMult As Double = 1
                        If isVehicle(Me.target) Then
                            sizeMult = Me.target.Model.GetDimensions().Length() * 0.3
                        ElseIf isObject(Me.target) Then
                            sizeMult = Me.target.Model.GetDimensions().Length() * 0.2
                        End If
                        ptfx_triggerOnEntity(user, "scr_fbi_dd_breach_smoke", "scr_agencyheist", user.GetOffsetFromWorldCoords(Me.target.Position), New Vector3(180, 0, 0), 0.35 * sizeMult)
                        ptfx_setAlpha(-1, 0.5)
                        If isVehicle(Me.target) OrElse isObject(Me.target) Then
                            Me.target.ApplyForceRelative(Vector3.RelativeFront * 0.1, Vector3.WorldEast * 5 + Vector3.WorldNorth * 2)
                            If isVehicle(Me.target) Then
                                ' i takes -0.5, -0.25, 0, 0.25 and 0.5, so five damage points are
                                ' stacked vertically on the side facing the user. Each starts 2 m
                                ' from the target towards the user and is converted into the
                                ' target's local space before SET_VEHICLE_DAMAGE.
                                Dim i As Double = -0.5
                                While i <= 0.5
                                    Dim outPos As Vector3 = Me.target.Position + Vector3.Normalize(user.Position - Me.target.Position) * 2
                                    outPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, target, outPos.X, outPos.Y, outPos.Z + i)
                                    Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, target, outPos.X, outPos.Y, outPos.Z, 200.0, 200.0, 1)
                                    i += 0.25
                                End While
                                ' Next(0, 8) gives 0 to 7, so one of eight door indices is broken
                                ' on each smoke tick.
                                Dim rndDoor As Short = CShort(rnd.[Next](0, 8))
                                CType(Me.target, Vehicle).BreakDoor(CType(rndDoor, VehicleDoor))
                            End If
                        End If
                    End If
                    ' After 5000 ms in stage 3 the target is released. These steps run once and
                    ' end the attack.
                    If Now.Subtract(chainStageTime).TotalMilliseconds > 5000 Then
                        user.FreezePosition = False
                        ' All eight proof flags and invincibility are cleared before a ped takes
                        ' 350 damage.
                        setEntityProofs(Me.target, False, False, False, False, False, False, False, False)
                        Me.target.IsInvincible = False
                        If isPed(Me.target) Then
                            damagePed(CType(Me.target, Ped), 350, 1)
                        End If
                        For Each effect As Integer In chainAttackFx
                            ' Handles equal to -1 are skipped here.
                            If Not effect = -1 Then ptfx_stop(effect)
                        Next
                        If isPed(target) Then
                            anim_stopPedAnim(CType(Me.target, Ped), "ragdoll@human", "on_fire", 2)
                            setPedToRagdoll(CType(target, Ped), 1000, 1000, 0, True, True, False)
                        End If
                        ' By VB precedence the test reads as a dead ped, or a target that is not a
                        ' vehicle and has a dimension vector shorter than 5. Live peds, vehicles
                        ' and large objects skip the burst.
                        If Not (Me.target.IsAlive OrElse Not isPed(Me.target)) OrElse Not isVehicle(Me.target) AndAlso Me.target.Model.GetDimensions().Length() < 5 Then
                            ptfx_triggerOnEntity(target, "scr_reconstruct_pipe_impact", "scr_reconstructionaccident", Vector3.Zero, Vector3.Zero, 0.25)
                            ptfx_setColor(-1, 0, 0, 0)
                            ptfx_setAlpha(-1, 10)
                            ptfx_triggerOnEntity(target, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1)
                            ptfx_setAlpha(-1, 10)
                            For ptfxStrength As Short = 1 To 5
                                ' Z offsets run -0.7, -0.4, -0.1, 0.2 and 0.5, so each pass places
                                ' its black, faint debris higher up the target.
                                ptfx_triggerOnEntity(target, "ent_dst_paint_cans", "core", New Vector3(0, 0, ptfxStrength * 0.3 - 1), Vector3.Zero, 1)
                                ptfx_setColor(-1, 0, 0, 0)
                                ptfx_setAlpha(-1, 10)
                                ptfx_triggerOnEntity(target, "ent_dst_dust", "core", New Vector3(0, 0, ptfxStrength * 0.3 - 1), Vector3.Zero, 1)
                                ptfx_setColor(-1, 0, 0, 0)
                                ptfx_setAlpha(-1, 10)
                                ptfx_triggerOnEntity(target, "ent_dst_gen_plastic_cont", "core", New Vector3(0, 0, ptfxStrength * 0.3 - 1), Vector3.Zero, 0.5)
                                ptfx_setColor(-1, 0, 0, 0)
                                ptfx_setAlpha(-1, 10)
                                ptfx_triggerOnEntity(target, "ent_ray_pro1_concrete_impacts", "des_vaultdoor", New Vector3(0, 0, ptfxStrength * 0.3 - 1), Vector3.Zero, 0.7)
                                ptfx_setColor(-1, 0, 0, 0)
                                ptfx_setAlpha(-1, 10)
                            Next
                            ptfx_triggerOnEntity(Me.target, "scr_agency3b_linger_smoke", "scr_agencyheistb", Vector3.Zero, New Vector3(55, 0, 0), 1)
                            ptfx_triggerOnEntity(Me.target, "scr_agency3b_linger_smoke", "scr_agencyheistb", Vector3.Zero, New Vector3(55, 0, 0), 1.5)
                            ' The decal is placed on the ground found below a point 1.5 above the
                            ' target.
                            addDecal(getGroundPos(Me.target.Position + Vector3.WorldUp * 1.5), TDecalTypes.bang_bullet_bang, 2, 2, 20, 1, 0.1, 0.1, 0.1)
                            ' The player's character and vehicles stay visible. Any other target
                            ' is hidden and a flame is built from it.
                            If Me.target.Handle <> Game.Player.Character.Handle AndAlso Not isVehicle(Me.target) Then
                                Me.target.IsVisible = False
                                Dim remains As New flame(Me.target)
                            End If
                            ' The target is flung straight away from the user at 15.
                            Me.target.Velocity = Vector3.Normalize(Me.target.Position - user.Position) * 15
                        End If
                        ' This resets every field the start of the grab set, so that attacking and
                        ' chainAttacking read as idle again.
                        anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)
                        anim_stopPedAnim(user, "move_action@mp_female@unarmed@core", "idle", 2)
                        user.Task.ClearLookAt()
                        chainTarget = Vector3.Zero
                        chainSpeed = 1
                        chainTipLeads = False
                        attacking = False
                        chainAttacking = False
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' The flow matches chainFlamesAttack for stages 0 and 1, with chain speed 2, a scream
        ''' instead of a pain sound and no proofs or invincibility. Stage 2 throws the target past
        ''' the user and ends the attack.
        ''' </summary>
        Private Sub chainHitAttack()
            ' Same lost-target reset as chainFlamesAttack.
            If Not Exists(target) Then
                chainAttacking = False
                attacking = False
                chainSpeed = 1
                chainTarget = Vector3.Zero
                chainTipLeads = False
                anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)
                anim_stopPedAnim(user, "move_action@mp_female@unarmed@core", "idle", 2)
                user.FreezePosition = False
                For Each effect As Integer In chainAttackFx
                    ptfx_stop(effect)
                Next
            Else
                If chainAttackStage = 0 Then
                    chainTarget = target.Position
                    chainSpeed = 2
                    chainTipLeads = True
                    user.FreezePosition = True
                    If Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1) AndAlso Now.Subtract(chainStageTime).TotalMilliseconds < 2000 Then
                        If timeSinceLastAnimPlay(user) > 100 Then
                            user.Task.ClearAll()
                            anim_playPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 8, animFlags.normal, False)
                        End If
                    ElseIf anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward") > 0.22 OrElse Now.Subtract(chainStageTime).TotalMilliseconds > 2000 Then
                        anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 0.1)
                        If isPed(target) Then
                            ptfx_triggerOnEntity(Me.target, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1)
                            ptfx_setAlpha(-1, 10)
                            chainAttackFx.Add(ptfx_startOnEntity(Me.target, "ent_sht_blood", "core", Vector3.Zero, Vector3.Zero, 1))
                            playScream(CType(Me.target, Ped))
                            playSoundFromEntity(-1, "Architect_Fall", Me.target, "FBI_HEIST_SOUNDSET")
                            setPedToRagdoll(CType(Me.target, Ped), 2000, 2000, 0, True, True, False)
                        ElseIf isVehicle(target) Then
                            ptfx_triggerOnEntity(Me.target, "ent_ray_big_drill_start_sparks", "des_bigjobdrill", Vector3.Zero, Vector3.Zero, 1.5)
                            playSoundFromEntity(-1, "FIB3A_LAND_FROM_HEIGHT_MASTER", Me.target, "")
                        Else
                            ptfx_triggerOnEntity(target, "ent_dst_rocks_small", "core", Vector3.Zero, Vector3.Zero, 1)
                        End If
                        target.ApplyForce(Vector3.Normalize(target.Position - user.Position) * 1.5, Vector3.WorldNorth * 0.25 + Vector3.WorldEast * 0.25)
                        holdAnimTime = anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward")
                        ' The hold point is 1 right, 2.5 up and 1 behind the user. A vehicle adds
                        ' 1 up and 1 forward, giving 1 right, 3.5 up and 0 behind.
                        holdOffset = Vector3.RelativeRight + Vector3.RelativeTop * 2.5 + Vector3.RelativeBack
                        If isVehicle(Me.target) Then holdOffset += Vector3.RelativeTop + Vector3.RelativeFront
                        ' throwDir is fixed here as a unit vector from the target towards the hold
                        ' point. Stage 2 keeps pushing along it without recomputing it.
                        throwDir = Vector3.Normalize(user.GetOffsetInWorldCoords(holdOffset) - Me.target.Position)
                        chainStageTime = Now
                        chainAttackStage = 1
                    Else
                        anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 1.2)
                    End If
                ElseIf chainAttackStage = 1 Then
                    If Now.Subtract(chainStageTime).TotalMilliseconds > 350 Then
                        chainStageTime = Now
                        chainAttackStage = 2
                        ' The camera shakes once, on the call that moves to stage 2.
                        GameplayCamera.Shake(CameraShake.SmallExplosion, 0.1)
                    End If
                ElseIf chainAttackStage = 2 Then
                    chainTarget = user.GetOffsetInWorldCoords(holdOffset)
                    chainTipLeads = True
                    chainSpeed = 3
                    ' Force is added only while the target is below 35, which caps how fast
                    ' repeated calls can make it go.
                    If target.Velocity.Length() < 35 Then
                        target.ApplyForce(throwDir * 25)
                    End If
                    ' The pose winds back at 0.01 per call, faster than the flames attack. For
                    ' example, from 0.25 it reaches 0 after 25 calls.
                    holdAnimTime -= 0.01
                    If holdAnimTime > 0 Then anim_setAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", holdAnimTime)
                    ' The throw ends when chainTip's position comes within 0.3 of chainTarget, or after 1000
                    ' ms.
                    If chainTip().Position.DistanceTo(chainTarget) < 0.3 OrElse Now.Subtract(chainStageTime).TotalMilliseconds > 1000 Then
                        If isPed(target) Then
                            ' Only peds take the 150 damage. Vehicles and objects just land where
                            ' the throw left them.
                            damagePed(CType(target, Ped), 150, 1)
                        End If
                        For Each effect As Integer In chainAttackFx
                            If Not effect = -1 Then ptfx_stop(effect)
                        Next
                        ' These steps reset the same fields as the end of chainFlamesAttack, and
                        ' the user is unfrozen in the same block.
                        chainTarget = Vector3.Zero
                        chainSpeed = 1
                        chainTipLeads = False
                        attacking = False
                        chainAttacking = False
                        user.FreezePosition = False
                        anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@thermal_charge@thermal_charge_str", "throw_m_fb_forward", 2)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Ticks each entry of the shared flameList once per call, from last to first.
        ''' </summary>
        Private Sub flamesTick()
            ' Counting down keeps the indices still ahead valid if an entry is removed from flameList
            ' during its own tick. An empty list gives a start of -1, so the loop body never runs.
            For index As Short = CShort(flameList.Count - 1) To 0 Step -1
                flameList(index).tick()
            Next
        End Sub

    End Class


End Class
