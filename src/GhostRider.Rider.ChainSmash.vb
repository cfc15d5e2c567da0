' Runs a chain ground-slam as a per-tick state machine on the rider. Each call moves
' chainAttackStage forward based on time since chainStageTime and on how far one melee animation
' has played. The wind-up holds the chain above the rider with the animation nearly frozen. The
' strike lays explosion effects and decals in a line ahead, then damages, ignites and pushes
' entities near that line. Recovery lets the clip run on, then clears the attack flags and chain
' state. Because stage timing reads chainStageTime, it must hold the attack's start time when
' stage 0 begins.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class GhostRider
	Inherits Script

	Partial Private Class TGhostRider

		''' <summary>
		''' Three-stage slam driven by chainAttackStage, with chainStageTime as the stage timer: 0 is the wind-up, 1 is the
		''' strike and 2 is the recovery.
		''' </summary>
		Private Sub chainSmashAttack()
			If chainAttackStage = 0 Then
				If user.Handle = Game.Player.Character.Handle Then
					' Only the player's ped turns to face the camera direction; other users keep
					' their own heading.
					user.Heading = THelper.directionToHeading(GameplayCamera.Direction)
				End If

				' This is recomputed every tick, so the chain keeps hanging 1 unit ahead of and 3
				' units above the rider while it turns.
				chainTarget = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 1.0F + Vector3.RelativeTop * 3.0F)
				chainTipLeads = True
				chainSpeed = 1.0R
				If Not THelper.anim_isPlayingPedAnim(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 1.0R) Then
					' The clip is replayed only if 100 ms have passed since the last play call, so
					' it is not restarted on every tick.
					If THelper.timeSinceLastAnimPlay(user) > 100.0R Then
						THelper.anim_playPedAnim(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 8.0R, THelper.animFlags.normal, False)
					End If
				Else
					' Past 25% of the clip, the speed drops to 0.1, which holds the raised pose
					' until the 750 ms wind-up runs out.
					If THelper.anim_getAnimTime(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot") > 0.25 Then
						THelper.anim_setAnimSpeed(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 0.1R)
					End If
				End If

				' Switches to the strike: the clip runs at 0.95 speed, the chain target moves 4
				' units ahead and 0.5 below, and the timer restarts.
				If Now.Subtract(chainStageTime).TotalMilliseconds > 750.0R Then
					chainAttackStage = 1
					THelper.anim_setAnimSpeed(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 0.95R)
					chainTarget = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 4.0F + Vector3.RelativeBottom * 0.5F)
					chainSpeed = 1.0R
					chainStageTime = Now
				End If
			ElseIf chainAttackStage = 1 Then
				If Not THelper.anim_isPlayingPedAnim(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 1.0R) Then
					If THelper.timeSinceLastAnimPlay(user) > 100.0R Then
						THelper.anim_playPedAnim(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 8.0R, THelper.animFlags.normal, False)
					End If
				End If

				' The strike lands at 1000 ms or at 38% of the clip, whichever comes first. Stage
				' 2 is set straight away, so the effects and damage below run exactly once.
				If Now.Subtract(chainStageTime).TotalMilliseconds > 1000.0R OrElse THelper.anim_getAnimTime(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot") > 0.38 Then
					chainAttackStage = 2
					chainStageTime = Now
					THelper.anim_setAnimSpeed(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 0.1R)

					THelper.playSoundFromEntity(-1, "Explosion_02", user, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")

					' A step of 0.5 gives 14 points from 0.5 to 7.0. A step of 1.0 gives 7 points,
					' from 0.5 to 6.5.
					Dim blastStep As Double = 0.5
					If bReducedEffects Then blastStep = 1.0R
					For pos As Double = 0.5 To 7.0 Step blastStep
						' Effect scale grows with distance: 0.4 × Max(0.35, pos/7) gives 0.14 at
						' pos 0.5 and 0.4 at pos 7.
						THelper.ptfx_triggerOnEntity(user, "ent_ray_pro1_vault_exp2", "des_vaultdoor", Vector3.RelativeFront * CSng(pos) + Vector3.RelativeBottom * 0.55F, New Vector3(0.0F, 0.0F, -105.0F), 0.4 * Max(0.35, pos / 7))

						THelper.addDecal(
							THelper.getGroundPos(user.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(pos))),
							THelper.TDecalTypes.burn4,
							4.0R * Max(0.35, pos / 7), 4.0R * Max(0.35, pos / 7), 20.0R, 1.0R, 0.1R, 0.1R, 0.1R)
						THelper.addDecal(
							THelper.getGroundPos(user.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(pos))),
							THelper.TDecalTypes.bang_concrete_bang,
							2.5R * Max(0.35, pos / 7), 2.5R * Max(0.35, pos / 7), 20.0R, 1.0R, 0.1R, 0.1R, 0.1R)
					Next
					GameplayCamera.Shake(CameraShake.SmallExplosion, 0.2F)

					Dim nearby = World.GetNearbyEntities(user.Position, 15.0F)
					For i = 0 To nearby.Length - 1
						Dim ent = nearby(i)
						' An exception on one entity skips only that entity.
						Try
							If THelper.Exists(ent) AndAlso ent.Handle <> user.Handle AndAlso Not ent.IsAttachedTo(user) AndAlso Not isBikeModel(ent) Then
								Dim distance = ent.Position.DistanceTo(user.Position)
								' Entities nearer to a point 0.1 behind the rider than to the
								' rider itself are behind it and are skipped.
								If distance > ent.Position.DistanceTo(user.GetOffsetInWorldCoords(Vector3.RelativeBack * 0.1F)) Then Continue For
								' linePoint is the point on the facing line at the entity's distance, so
								' lineDist is how far the entity sits off that line.
								Dim linePoint = user.Position + THelper.RotationToDirection(user.Rotation) * CSng(distance)
								Dim lineDist = linePoint.DistanceTo(ent.Position)
								If lineDist > 2.0R Then
									' Beyond 2 units off the line, a ray cast from near the user's
									' feet toward a point 2 units past linePoint still counts a direct
									' hit on this entity.
									Dim result = World.Raycast(user.Position + Vector3.WorldDown * 0.2F, linePoint + Vector3.Normalize(ent.Position - linePoint) * 2.0F, IntersectOptions.Everything, user)
									' A ray that hits this exact entity sets lineDist to 1.0,
									' which pulls the entity into the hit band below.
									If result.DitHitEntity AndAlso result.HitEntity.Handle = ent.Handle Then lineDist = 1.0R
								End If
								If lineDist < 2.0R Then
									If THelper.isPed(ent) Then THelper.damagePed(ent, 300, 1)

									Dim fx As TTempPTFX
									' Gives a size between 0.5 and 0.7.
									Dim size = 0.5R + rnd.NextDouble() * 0.2R
									fx = New TTempPTFX(THelper.ptfx_startOnEntity(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 5.0R)
									THelper.ptfx_setAlpha(fx.fxid, 5.0R)

									If THelper.isVehicle(ent) Then
										If THelper.getEntityBoneIndexByName(ent, "engine") <> -1 Then
											size = 1.5R + rnd.NextDouble() * 0.5R
											fx = New TTempPTFX(THelper.ptfx_startOnEntityBone(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", THelper.getEntityBoneIndexByName(ent, "engine"), Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 2.0R)
										End If
										If THelper.getEntityBoneIndexByName(ent, "bumper_r") <> -1 Then
											size = 1.5R + rnd.NextDouble() * 0.5R
											fx = New TTempPTFX(THelper.ptfx_startOnEntityBone(ent, "scr_ex2_jeep_engine_fire", "cut_exile2", THelper.getEntityBoneIndexByName(ent, "bumper_r"), Vector3.Zero, Vector3.Zero, size), ent, 10000, size, 2.0R)
										End If

										CType(ent, Vehicle).PetrolTankHealth -= 100.0F

										Dim damage = 150.0R
										' For each chain piece, a dent is placed 1 unit from the
										' vehicle's centre toward that piece. It is converted to
										' an entity-local offset before the damage call.
										For Each piece In chainPieces
											Dim dentPos = ent.Position + Vector3.Normalize(piece.chain.Position - ent.Position) * 1.0F
											dentPos = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, ent, dentPos.X, dentPos.Y, dentPos.Z)
											[Function].Call(Hash.SET_VEHICLE_DAMAGE, ent, dentPos.X, dentPos.Y, dentPos.Z, damage, damage, 1)
										Next
									End If

									[Function].Call(Hash.START_ENTITY_FIRE, ent)
									' The force pushes the entity away from the facing line.
									ent.ApplyForce(Vector3.Normalize(ent.Position - linePoint) * 10.0F, Vector3.WorldNorth + Vector3.WorldEast)
								End If
							End If
						Catch ex As Exception
						End Try
					Next
				End If
			ElseIf chainAttackStage = 2 Then
				' After 300 ms of recovery, the clip returns to normal speed so the follow-through
				' plays out.
				If Now.Subtract(chainStageTime).TotalMilliseconds > 300.0R Then
					THelper.anim_setAnimSpeed(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 1.0R)
				End If

				' Recovery ends at 1000 ms or at 59% of the clip. It then clears both attack
				' flags, zeroes chainTarget and stops the clip.
				If Now.Subtract(chainStageTime).TotalMilliseconds > 1000.0R OrElse THelper.anim_getAnimTime(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot") > 0.59 Then
					chainAttacking = False

					attacking = False
					chainTarget = Vector3.Zero
					chainTipLeads = False
					chainSpeed = 1.0R
					THelper.anim_stopPedAnim(user, "melee@large_wpn@streamed_core", "ground_attack_on_spot", 2.0R)
				End If
			End If
		End Sub
	End Class
End Class
