' Runs the rider's hellfire chain and body flames, and tears down everything the rider owns. The
' chain moves through set stages: releaseChain sets releasingChain and unholstering, and
' updateChain plays the unholster animation and then calls spawnChain. While chainPhysical is set,
' updateChain drives the pieces on each call, either trailing loosely behind the hand or reaching
' toward chainTarget. hideChain starts the pull-in, which updateChain finishes by calling
' removeChain. startHeadFX and removeAura keep particle handles in auraFx and the hand fields,
' with -1 meaning no effect, and updateRagingBullFX restarts them when the speed class changes.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Partial Public Class GhostRider
    Inherits Script

    Partial Private Class TGhostRider
        ''' <summary>
        ''' The ped that every bone lookup, attachment and particle effect in this class is tied to.
        ''' </summary>
        Public user As Ped

        ''' <summary>
        ''' When True, each chain piece follows the piece after it instead of the one before it, and
        ''' the update loops stop one index earlier.
        ''' </summary>
        Private chainTipLeads As Boolean
        Private C8AA1 As Prop
        Private jaw As Prop
        Private fn As Prop
        Private fo As Prop
        Private fp As Prop
        Private jerrycan As Prop
        ''' <summary>
        ''' Aux props made by spawnChain; remove and removeChain both delete them.
        ''' </summary>
        Private chainAuxProps As List(Of Prop)
        Private jawAnims As List(Of TPenancePaintJaw)

        ''' <summary>
        ''' Ordered from the hand outward: index 0 is the piece attached to the right hand, and the
        ''' last entry is the piece the pull-in steers to the hook point.
        ''' </summary>
        Public chainPieces As List(Of TChainPiece)
        Public lastVehHandle As Integer = -1

        ''' <summary>
        ''' True from spawnChain until the pull-in starts or removeChain runs; hideChain and
        ''' releaseChain check it so the chain cannot be spawned or pulled in twice.
        ''' </summary>
        Public chainPhysical As Boolean
        ''' <summary>
        ''' Vector3.Zero means no target, and the chain then trails behind; any other value makes
        ''' updateChain stretch the chain toward it.
        ''' </summary>
        Private chainTarget As Vector3
        Private chainGravityOff As Boolean
        ''' <summary>
        ''' Scales the reach speed; the constructor sets it to 1, which gives the base 15.5.
        ''' </summary>
        Private chainSpeed As Double
        Private chainPullingIn As Boolean
        ''' <summary>
        ''' Set by hideChain; updateChain measures the 500 ms catch window from it.
        ''' </summary>
        Private pullInStart As DateTime
        Private releasingChain As Boolean
        Private unholstering As Boolean
        ''' <summary>
        ''' Set by spawnChain; the far-away auto-hide waits until 1000 ms after it.
        ''' </summary>
        Private chainOutTime As DateTime

        ''' <summary>
        ''' Particle handles started by startHeadFX; removeAura stops and clears them all.
        ''' </summary>
        Private auraFx As List(Of Integer)
        Private gb As Integer
        Private gc As Integer
        Private rightHandFx As Integer
        Private leftHandFx As Integer
        Private gf As Integer
        Private BBAAA As Integer
        ''' <summary>
        ''' The speed class the current aura was started for (faster than 15); updateRagingBullFX
        ''' restarts the aura only when this changes.
        ''' </summary>
        Private movingFast As Boolean

        Public attackMode As TAttackMode
        ''' <summary>
        ''' Nothing when no fireball is held; removeHeldFireball resets it.
        ''' </summary>
        Private heldFireball As TFireball
        Public penanceStareList As List(Of TPenanceStare)
        Private muzzleFx As Integer
        ''' <summary>
        ''' Every fireball in this list is removed by remove().
        ''' </summary>
        Private fireballs As List(Of TFireball)

        ''' <summary>
        ''' Allocates every list before any method runs, so the loops and Add calls in the other
        ''' methods never meet Nothing.
        ''' </summary>
        Public Sub New(pUser As Ped)
            user = pUser
            chainAuxProps = New List(Of Prop)
            jawAnims = New List(Of TPenancePaintJaw)
            chainPieces = New List(Of TChainPiece)
            auraFx = New List(Of Integer)
            penanceStareList = New List(Of TPenanceStare)
            fireballs = New List(Of TFireball)
            flameRingFx = New List(Of Integer)
            flameFx = New List(Of Integer)
            nearbyEntities = New List(Of Entity)
            burnVictims = New List(Of TBurnVictim)
            chainAttackFx = New List(Of Integer)
            rammedHandles = New List(Of Integer)
            ' -1 marks an effect handle with nothing running.
            gb = -1
            gc = -1
            rightHandFx = -1
            leftHandFx = -1
            gf = -1
            BBAAA = -1
            muzzleFx = -1
            liftFx = -1
            hitFx = -1
            ' The flame thrower starts off; maxChainCharge is the full chain charge.
            flameThrowerOff = True
            maxChainCharge = 100
            grabClipDir = 1
            chainSpeed = 1
        End Sub

        ''' <summary>
        ''' Ticks the jaw animations; each one ends by throwing, which drops it.
        ''' </summary>
        Private Sub tickJawAnims()
            ' Walks backward so that RemoveAt on a failed entry does not shift entries that have
            ' not been ticked yet.
            For i As Integer = jawAnims.Count - 1 To 0 Step -1
                Try
                    jawAnims(i).tick()
                Catch e As Exception
                    jawAnims.RemoveAt(i)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Starts the unholster, which spawns the chain, unless a chain is out, coming or going.
        ''' </summary>
        Private Sub releaseChain()
            ' All three flags must be clear, so a release, a live chain or a pull-in in progress
            ' blocks a second spawn.
            If Not chainPhysical AndAlso Not releasingChain AndAlso Not chainPullingIn Then
                releasingChain = True
                unholstering = True
            End If
        End Sub

        ''' <summary>
        ''' Starts the pull-in of a chain that is out, once no chain attack (chainAttacking) still pulls with it.
        ''' updateChain removes it once it is caught.
        ''' </summary>
        Public Sub hideChain()
            ' chainAttacking holds the chain out; hideChain does nothing until it clears, and the
            ' caller must call again.
            If chainPhysical AndAlso Not chainPullingIn AndAlso Not chainAttacking Then
                chainPullingIn = True
                pullInStart = Now
            End If
        End Sub

        ''' <summary>
        ''' Spawns the chain at the right hand: chainPieceCount pieces, the first held by the hand, each
        ''' with a flame and a visible aux prop that rides on it.
        ''' </summary>
        Private Sub spawnChain()
            ' Every piece starts at the hand position, and the physics update spreads them out
            ' later.
            Dim handPos As Vector3 = user.GetBoneCoord(Bone.PH_R_Hand)
            For i As Short = 1 To chainPieceCount
                Dim chain As Prop = World.CreateProp(THOR_LightObj, handPos, False, False)
                Dim aux As Prop = World.CreateProp(THOR_LightObj, handPos, False, False)
                ' If either prop fails to appear, that piece is skipped, so chainPieces can hold
                ' fewer than chainPieceCount entries.
                If Exists(chain) AndAlso Exists(aux) Then
                    aux.AttachTo(chain, 0)
                    chainAuxProps.Add(aux)
                    Dim piece As New TChainPiece(chain, aux)
                    piece.startChainFX()
                    chainPieces.Add(piece)
                End If
            Next
            ' Only the first piece is attached to the hand; the rest hang free and are pulled
            ' along by updateChain. The Count check covers the case where no piece spawned.
            If chainPieces.Count > 0 Then chainPieces(0).chain.AttachTo(user, getPedBoneIndex(user, Bone.PH_R_Hand), Vector3.Zero, Vector3.Zero)
            chainPhysical = True
            ' Starts the 1000 ms grace period before a far-away chain is pulled in.
            chainOutTime = Now
        End Sub

        Private Sub removeChain()
            ' What the chain holds is let go with it: a grab still being pulled in (grabStage 0 to 2), and a
            ' lifted entity still on the hold (throwStage below 1), whose throw then ends. An entity already
            ' thrown flies on, and a grab past its pull (grabStage -1) stays with the stare that holds it.
            If grabStage >= 0 Then releaseGrab()
            If throwStage < 1 Then dropLiftedEntity()
            If throwStage = 0 Then throwStage = 2
            ' Effects are stopped before the props are deleted.
            For Each cpiece In chainPieces
                cpiece.stopChainFX()
                If Exists(cpiece.auxProp) Then cpiece.auxProp.Delete()
                If Exists(cpiece.chain) Then cpiece.chain.Delete()
                ' Removing the aux prop from chainAuxProps means remove() will not try to delete
                ' it again.
                chainAuxProps.Remove(cpiece.auxProp)
            Next
            chainPieces.Clear()
            chainPhysical = False
        End Sub

        ''' <summary>
        ''' Takes at most one branch per call, in priority order: pull-in, then release, then live
        ''' chain. A final pass then hides the chain props and shows their aux props while the chain
        ''' is live.
        ''' </summary>
        Private Sub updateChain()
            ' Starts True, and only the last piece changes it. An empty chainPieces, or a last
            ' piece that throws, therefore ends the pull-in on the first call.
            Dim newChainState As Boolean
            Dim hookPos As Vector3
            Dim maxTickLength As Short
            Dim isCatching As Boolean

            If (chainPullingIn) Then
                'define target world pos
                newChainState = True
                hookPos = user.GetBoneCoord(Bone.SKEL_Spine3)
                ' A gain, not a distance: each piece's velocity is its offset times this. With 12,
                ' a piece 0.5 units from its goal moves at 6 units per second.
                maxTickLength = 12

                isCatching = False
                ' For 500 ms after pullInStart the hook point moves above and in front of the user, and
                ' isCatching keeps the last piece pulling, so the pull-in cannot finish inside
                ' that window.
                If ((Now.Subtract(pullInStart).TotalMilliseconds < 500)) Then
                    isCatching = True
                    maxTickLength = 10
                    hookPos = user.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.5 + Vector3.RelativeTop * 2 + Vector3.RelativeRight * 0.5)
                End If

                If (Exists(user.CurrentVehicle)) Then
                    ' The result is stored in a Short, so it is rounded to a whole number. At
                    ' speed 4 the gain becomes 12 + 12 = 24.
                    maxTickLength += user.CurrentVehicle.Velocity.Length * 3                                                'helps chain catch up with moving bike
                Else
                    maxTickLength += user.Velocity.Length * 3                                                               'helps chain catch up with moving user
                End If

                ' Cleared at the start of the pull-in, so the live-chain branch and a second
                ' hideChain stay out while the pieces come back.
                chainPhysical = False

                For Each cPiece In chainPieces
                    Try
                        Dim actChain As Prop
                        actChain = cPiece.chain
                        ' A piece more than 10 units away is pulled back by attaching it to the
                        ' user, waiting one frame with Script.Wait(0), and detaching it.
                        If (actChain.Position.DistanceTo(user.Position) > 10) Then
                            actChain.AttachTo(user, 0)
                            Script.Wait(0)
                            actChain.Detach()
                        End If

                        Dim iChain As Short
                        iChain = chainPieces.IndexOf(cPiece)

                        ' The first piece is detached from the hand here so it can be pulled like
                        ' the rest.
                        If (iChain = 0) Then actChain.Detach()

                        setCollision(actChain, False, True)

                        Dim isLastPiece As Boolean                                                           'this is the last chain in the list?
                        ' The last piece is found by comparing prop handles rather than the loop
                        ' index.
                        isLastPiece = (chainPieces(chainPieces.Count - 1).chain.Handle = actChain.Handle)
                        If Not isLastPiece Then
                            Dim nextChain As Prop = chainPieces(iChain + 1).chain
                            ' Every piece but the last chases the piece after it, so the chain
                            ' folds up behind the last piece as that piece heads for the hook.
                            ' Exit Try skips the hook logic.
                            actChain.Velocity = (nextChain.Position - actChain.Position) * maxTickLength
                            Exit Try
                        End If

                        Dim actDist As Double

                        actDist = actChain.Position.DistanceTo(hookPos)
                        ' A last piece within 0.35 of the hook counts as caught, but only once the
                        ' catch window has ended.
                        If (actDist > 0.35 OrElse isCatching) Then
                            newChainState = False
                            actChain.Velocity = (hookPos - actChain.Position) * maxTickLength                                      'keep pulling chain
                        Else                                                                                'first point reached the hook point
                            actChain.Detach()                                       'detach chain
                            actChain.AttachTo(user, getPedBoneIndex(user, Bone.SKEL_Spine3), Vector3.Zero, Vector3.Zero)
                            newChainState = True
                        End If
                    Catch

                    End Try
                Next

                ' The pull-in ends on the call where the last piece is caught, and removeChain
                ' then deletes every piece.
                chainPullingIn = Not newChainState
                If (Not chainPullingIn) Then                            'it is visual again
                    If (Exists(jerrycan)) Then jerrycan.IsVisible = True      'show jerrycan again
                    removeChain()
                End If

                ' INPUT_ATTACK is toggled off on every call during the pull-in.
                toggleControl(controls.INPUT_ATTACK, False)
            ElseIf (releasingChain) Then
                If (unholstering) Then
                    ' When the unholster animation is not playing, it is started, but only if more
                    ' than 100 ms have passed since the last animation play, so it is not
                    ' restarted on every call.
                    If (Not anim_isPlayingPedAnim(user, "weapon@w_sp_jerrycan", "unholster", 1)) Then
                        If (timeSinceLastAnimPlay() > 100) Then anim_playPedAnim(user, "weapon@w_sp_jerrycan", "unholster", 8, animFlags.UpperBodyOnly Or animFlags.AllowRotation, False)
                    Else
                        ' unholstering follows what anim_isPlayingPedAnim returns with the 0.219
                        ' argument; once that is False, the next call takes the spawn branch.
                        unholstering = anim_isPlayingPedAnim(user, "weapon@w_sp_jerrycan", "unholster", 0.219)
                    End If
                Else
                    ' releasingChain is cleared before spawnChain() runs, so this branch is left after one call.
                    releasingChain = False
                    spawnChain()
                End If
                toggleControl(controls.INPUT_ATTACK, False)
            ElseIf (chainPhysical) Then
                Dim lastChain As Prop = Nothing
                ' With chainTipLeads each piece follows the piece after it (iPiece + 1), so the loop stops
                ' at Count - 2 to keep that index in range. Otherwise each piece follows the one
                ' before it and the loop runs to Count - 1.
                Dim lastIndex As Short = 1
                If (chainTipLeads) Then lastIndex = 2
                ' Latches to True once any piece is more than 20 units from the user.
                Dim farAway As Boolean = False

                ' No target: collision is on and each piece trails the piece it follows.
                If (chainTarget = Vector3.Zero) Then
                    For iPiece As Short = 0 To chainPieces.Count - lastIndex
                        Dim piece As TChainPiece = chainPieces(iPiece)
                        Try
                            If (Exists(piece.chain)) Then
                                If (farAway OrElse piece.chain.Position.DistanceTo(user.Position) > 20) Then farAway = True

                                If (iPiece > 0) Then
                                    If (chainTipLeads) Then
                                        lastChain = chainPieces(iPiece + 1).chain
                                    Else
                                        lastChain = chainPieces(iPiece - 1).chain
                                    End If
                                    piece.collisionOn()

                                    Dim actDist As Double = piece.chain.Position.DistanceTo(lastChain.Position)
                                    ' The slack allowed between pieces shrinks as the user speeds
                                    ' up. It is 0.3 when still, 0.2 above speed 1 and 0.1 above
                                    ' speed 4, so the chain hangs tighter when moving.
                                    Dim minDist As Double = 0.3
                                    If (user.Velocity.Length > 4) Then
                                        minDist = 0.1
                                    ElseIf (user.Velocity.Length > 1) Then
                                        minDist = 0.2
                                    End If

                                    If (actDist > minDist) Then
                                        ' The gain is at least 5 and grows with user speed. At
                                        ' speed 10 it is 12, so a piece 0.4 units behind gets a
                                        ' velocity of 4.8, plus a force that pulls it toward its
                                        ' neighbour and slightly down.
                                        piece.chain.Velocity = (lastChain.Position - piece.chain.Position) * System.Math.Max(5.0, user.Velocity.Length * 1.2)
                                        piece.chain.ApplyForce((lastChain.Position - piece.chain.Position) * 25 + Vector3.WorldDown * 0.2)
                                    End If
                                End If

                                ' Each piece gets two orange lights: a short-range bright one and
                                ' a wide dim one.
                                World.DrawLightWithRange(piece.chain.Position, Color.FromArgb(255, 255, 150, 50), 0.3, 1)
                                World.DrawLightWithRange(piece.chain.Position, Color.FromArgb(255, 255, 150, 50), 0.1, 20)
                            End If
                        Catch

                        End Try
                    Next
                Else
                    ' The target is chainPieceCount * 0.1 units from chainBase() toward chainTarget. For example, a chainPieceCount of 50
                    ' puts it 5 units out.
                    Dim targetPos As Vector3 = chainBase().Position + Vector3.Normalize(chainTarget - chainBase().Position) * GhostRider.chainPieceCount * 0.1

                    ' Reaching toward a target: collision is off, and each piece heads for a spot
                    ' 0.1 units past the piece it follows, in the direction of targetPos.
                    For iPiece As Short = 0 To chainPieces.Count - lastIndex
                        Dim piece As TChainPiece = chainPieces(iPiece)
                        Try
                            If (Exists(piece.chain)) Then
                                Native.Function.Call(Hash._0xF4080490ADC51C6F, piece.chain)

                                If (farAway OrElse piece.chain.Position.DistanceTo(user.Position) > 20) Then farAway = True

                                If (iPiece > 0) Then
                                    If (chainTipLeads) Then
                                        lastChain = chainPieces(iPiece + 1).chain
                                    Else
                                        lastChain = chainPieces(iPiece - 1).chain
                                    End If
                                    piece.collisionOff()

                                    ' The 0.1 spacing matches the 0.1 per piece used for the total
                                    ' reach in targetPos.
                                    Dim goalPos As Vector3 = lastChain.Position + Vector3.Normalize(targetPos - piece.chain.Position) * 0.1
                                    Dim actDist As Double = piece.chain.Position.DistanceTo(goalPos)
                                    Dim minDist As Double = 0.3
                                    If (user.Velocity.Length > 4) Then
                                        minDist = 0.1
                                    ElseIf (user.Velocity.Length > 1) Then
                                        minDist = 0.2
                                    End If

                                    ' Pieces are driven only while chainTip is more than 1 unit from
                                    ' the target. Beyond 1.5 they move at a fixed 15.5 * chainSpeed.
                                    ' Between 1 and 1.5 the speed is proportional to the gap, so
                                    ' they slow near the end.
                                    If (chainTip().Position.DistanceTo(targetPos) > 1) Then
                                        If (actDist > minDist) Then
                                            If (chainTip().Position.DistanceTo(targetPos) > 1.5) Then
                                                piece.chain.Velocity = Vector3.Normalize(goalPos - piece.chain.Position) * 15.5 * chainSpeed
                                            Else
                                                ' This speed comes from the piece's distance to its
                                                ' own goalPos. A piece 0.25 units from goalPos with
                                                ' chainSpeed 1 moves at 3.875.
                                                piece.chain.Velocity = (goalPos - piece.chain.Position) * 15.5 * chainSpeed
                                            End If
                                        End If
                                    End If

                                    ' A small steady downward force applies even when the piece is
                                    ' not being driven.
                                    piece.chain.ApplyForce(Vector3.WorldDown * 0.025)
                                End If

                                World.DrawLightWithRange(piece.chain.Position, Color.FromArgb(255, 255, 150, 50), 0.3, 1)
                                World.DrawLightWithRange(piece.chain.Position, Color.FromArgb(255, 255, 150, 50), 0.1, 20)
                            End If
                        Catch

                        End Try
                    Next
                End If

                ' A far-away chain is pulled back only after the grace period, so a freshly thrown
                ' chain is not recalled at once.
                If (farAway) Then
                    ' When the chain is far from the user, it is hidden only if more than 1000 ms
                    ' have passed since chainOutTime.
                    If (Now.Subtract(chainOutTime).TotalMilliseconds > 1000) Then hideChain()
                End If

                If (chainTarget <> Vector3.Zero) Then
                    ' This uses the same formula as targetPos, so chainTip heads for the point the
                    ' pieces are aiming at.
                    Dim endPos As Vector3 = chainBase().Position + Vector3.Normalize(chainTarget - chainBase().Position) * GhostRider.chainPieceCount * 0.1
                    ' chainGravityOff records that gravity is off, so gravity is switched only when chainTarget changes
                    ' between zero and non-zero.
                    If (Not chainGravityOff) Then
                        chainGravityOff = True
                        For Each gPiece In chainPieces
                            gPiece.chain.HasGravity = False
                        Next
                    End If

                    ' chainTip is pushed at a fixed 25 toward the end point until it is within 0.5 of
                    ' it.
                    If (Not (chainTip().Position.DistanceTo(endPos) < 0.5)) Then
                        ' The tip is driven on its own at this speed, while the other pieces
                        ' follow it through the loop above.
                        chainTip().Velocity = Vector3.Normalize(endPos - chainTip().Position) * 25
                    End If
                ElseIf (chainGravityOff) Then
                    chainGravityOff = False
                    For Each gPiece In chainPieces
                        gPiece.chain.HasGravity = True
                    Next
                End If
            End If

            ' During the pull-in chainPhysical is False, so this visibility pass is skipped.
            If (chainPhysical) Then
                For Each vPiece In chainPieces
                    Try
                        If Exists(vPiece.chain) Then vPiece.chain.IsVisible = False
                        If Exists(vPiece.auxProp) Then vPiece.auxProp.IsVisible = True
                    Catch

                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Tears down the rider: particle effects, props, the chain, fireballs, and the ped
        ''' settings changed elsewhere.
        ''' </summary>
        Public Sub remove()
            removeAura()
            If (muzzleFx <> -1) Then
                ptfx_stop(muzzleFx)
                muzzleFx = -1
            End If

            If Exists(C8AA1) Then C8AA1.Delete()
            If Exists(jaw) Then jaw.Delete()
            If Exists(fn) Then fn.Delete()
            If Exists(fo) Then fo.Delete()
            If Exists(fp) Then fp.Delete()
            If Exists(jerrycan) Then jerrycan.Delete()
            ' Aux props are deleted and the list is cleared before removeChain runs, so
            ' removeChain's Exists checks skip props already deleted here.
            For Each aux In chainAuxProps
                If Exists(aux) Then aux.Delete()
            Next
            C8AA1 = Nothing
            jaw = Nothing
            fn = Nothing
            fo = Nothing
            fp = Nothing
            jerrycan = Nothing
            chainAuxProps.Clear()

            removeChain()

            ' Health is reset to 100 out of a maximum of 200.
            user.MaxHealth = 200
            user.Health = 100

            ' Each fireball is removed, but the list itself is not cleared here.
            For Each fireball In fireballs
                fireball.remove()
            Next

            Native.Function.Call(Hash.SET_PED_INFINITE_AMMO_CLIP, user, False)
            allowRagdoll(user)
            ' setEntityProofs is called with every flag False.
            setEntityProofs(user, False, False, False, False, False, False, False, False)
            Native.Function.Call(Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, user, 0)
        End Sub

        ''' <summary>
        ''' Calling removeAura first means repeated calls replace the flames instead of stacking
        ''' them.
        ''' </summary>
        Public Sub startHeadFX()
            removeAura()

            ' movingFast chooses the spine flame: larger and brighter when False, smaller and fainter
            ' when True.
            If Not movingFast Then
                auraFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Spine3, "fire_wrecked_car_vent", "core", New Vector3(0.45, 0.1, -0.05), New Vector3(0, 90, 0), 0.65))
                ' The handle just added is always the last entry of auraFx.
                ptfx_setAlpha(auraFx(auraFx.Count - 1), 1.35)
            Else
                auraFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Spine3, "fire_wrecked_car_vent", "core", New Vector3(0.35, 0.03, -0.05), New Vector3(0, 90, 0), 0.45))
                ptfx_setAlpha(auraFx(auraFx.Count - 1), 0.5)
            End If


            ' Three small flames on the head bone, offset above the head and to its left and
            ' right, all at full alpha.
            auraFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2, 0, 0.35), New Vector3(0, 90, 0), 0.0005))
            ptfx_setAlpha(auraFx(auraFx.Count - 1), 1.35)


            auraFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2, 0.15, -0.15), New Vector3(0, 90, 0), 0.0005))
            ptfx_setAlpha(auraFx(auraFx.Count - 1), 1.35)

            auraFx.Add(ptfx_startOnPedBone(user, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2, -0.15, -0.15), New Vector3(0, 90, 0), 0.0005))
            ptfx_setAlpha(auraFx(auraFx.Count - 1), 1.35)

            ' The hand effects are stored in fields rather than auraFx, and removeAura stops them
            ' separately.
            leftHandFx = ptfx_startOnPedBone(user, Bone.PH_L_Hand, "scr_sol1_fire_drip", "scr_martin1", New Vector3(-0.015, 0.035, 0), New Vector3(0, 0, -90), 1.5)
            rightHandFx = ptfx_startOnPedBone(user, Bone.PH_R_Hand, "scr_sol1_fire_drip", "scr_martin1", New Vector3(-0.015, 0.035, 0), New Vector3(0, 0, -90), 1.5)

        End Sub

        Private Sub updateRagingBullFX()
            ' On foot the speed is taken as 1; in a vehicle it is the vehicle's speed, but never
            ' less than 2.
            Dim userSpeed As Double = 1.0F
            Dim userVelocity As Vector3 = user.Velocity

            If Exists(user.CurrentVehicle) Then
                userSpeed = System.Math.Max(2, user.CurrentVehicle.Speed)
                If (user.CurrentVehicle.Model.IsBike) Then
                    ' The helmet call is made on Game.Player.Character, not on user.
                    Native.Function.Call(Hash.SET_PED_HELMET, Game.Player.Character, 0)
                End If
                userVelocity = user.CurrentVehicle.Velocity
            End If

            ' Above 15 the faster aura is used. startHeadFX runs only when the class changes, not
            ' on every call.
            If (userVelocity.Length > 15) Then
                If (Not movingFast) Then
                    movingFast = True
                    startHeadFX()
                End If

            Else
                If (movingFast) Then
                    movingFast = False
                    startHeadFX()
                End If

            End If

            Dim dirNP As Vector3
            dirNP = RotationToDirection(user.Rotation)
            Dim speedCapped As Double
            ' Clamped to the range 1 to 5: a vehicle speed of 12 gives 5, and on foot it gives 1.
            speedCapped = System.Math.Min(5, System.Math.Max(1, userSpeed))

            Dim goalPos As Vector3
            goalPos = user.GetBoneCoord(Bone.SKEL_Head) + dirNP * (1.0 + System.Math.Min(10.0, userSpeed * 0.5)) * 0.35 + Vector3.WorldUp * 0.2
            goalPos = user.GetBoneCoord(Bone.SKEL_Head) - dirNP * 0.35 + Vector3.WorldUp * 0.2

        End Sub

        ''' <summary>
        ''' Stops every running handle and resets each field to -1, so a second call stops nothing.
        ''' </summary>
        Private Sub removeAura()
            ' -1 entries in auraFx are skipped.
            For Each fxh In auraFx
                If (fxh <> -1) Then
                    ptfx_stop(fxh)
                End If
            Next
            auraFx.Clear()

            If (gc <> -1) Then
                ptfx_stop(gc)
            End If

            If (gb <> -1) Then
                ptfx_stop(gb)
            End If

            If (leftHandFx <> -1) Then
                ptfx_stop(leftHandFx)
            End If

            If (rightHandFx <> -1) Then
                ptfx_stop(rightHandFx)
            End If

            If (BBAAA <> -1) Then
                ptfx_stop(BBAAA)
            End If

            If (gf <> -1) Then
                ptfx_stop(gf)
            End If

            gc = -1
            gb = -1
            leftHandFx = -1
            rightHandFx = -1
            BBAAA = -1
            gf = -1
        End Sub

        Public Function getAttackModeStr() As String

            If (attackMode = TAttackMode.fireball) Then Return "Fireball"
            If (attackMode = TAttackMode.chain) Then Return "Chain"
            If (attackMode = TAttackMode.penanceStare) Then Return "Penance stare"
            ' The flame thrower name is returned wrapped in double quotes, and any mode not listed
            ' gives "None".
            If (attackMode = TAttackMode.flameThrower) Then Return """Flame thrower"""
            Return "None"
        End Function

        Private Sub removeHeldFireball()
            If (heldFireball IsNot Nothing) Then
                heldFireball.remove()
                ' heldFireball is cleared so a second call does nothing.
                heldFireball = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Matches by entity handle. Stares whose victim no longer exists are skipped, and Nothing
        ''' is returned when no stare matches.
        ''' </summary>
        Private Function getStareByVictim(ByVal target As Entity) As TPenanceStare
            For Each auxStare In penanceStareList
                If Exists(auxStare.victim) AndAlso auxStare.victim.Handle = target.Handle Then Return auxStare
            Next
            Return Nothing
        End Function

    End Class

End Class
