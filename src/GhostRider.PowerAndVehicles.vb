' Turns the player into a rider and back, and keeps the vehicles and effects tied to riders up to
' date each tick. powerOn plays a kneel or idle animation with particle effects, then fades the
' screen out. Under the fade it backs up the model, weapons, clothes and props, may swap the
' model, registers a new TGhostRider in riders and puts the player back in their seat. powerOff
' undoes this in reverse order, and powerOn first tears down any existing rider the same way. The
' per-tick routines share activeRider, riders, vehicleBackups and effects with both power methods.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.NaturalMotion
Imports System.Windows.Forms

Partial Public Class GhostRider
    Inherits GTA.Script

    ''' <summary>
    ''' Shared random source; powerOn uses it only to pick between the kneel and the idle
    ''' transformation.
    ''' </summary>
    Private Shared rnd As System.Random

    Private iniFile As CustomIniFile
    Private currentAttackMode As GhostRider.TGhostRider.TAttackMode
    Private isLoaded As Boolean
    ''' <summary>
    ''' When useAltModel is set, powerOn overwrites this with riderModelAlt, so later calls keep
    ''' using the alternative model.
    ''' </summary>
    Private Shared riderModel As Model
    Private Shared riderModelAlt As Model

    ''' <summary>
    ''' Read just before the swap in powerOn and set back onto the player at teardown, but only when
    ''' powerChangedModel is true.
    ''' </summary>
    Private originalModel As GTA.Model

    ''' <summary>
    ''' Both backups are built in powerOn after any old rider has been torn down, and restored in
    ''' both teardown paths.
    ''' </summary>
    Private clothesBackup As TClothesBackup
    Private propsBackup As TClothesBackup

    ''' <summary>
    ''' Records whether the last power-on swapped the model, so teardown swaps back only in that
    ''' case; it is also written to the ini file.
    ''' </summary>
    Private powerChangedModel As Boolean
    Private playerRider As GhostRider.TGhostRider
    ''' <summary>
    ''' Holds at most one backup per vehicle handle, because tickVehicles adds one only when
    ''' getVehicleBackup finds none. Entries are removed when the rider's bike is torn down.
    ''' </summary>
    Private vehicleBackups As List(Of GhostRider.TVehicleBackup) = New List(Of GhostRider.TVehicleBackup)
    ''' <summary>
    ''' Set to -1 while there is no rider, so the vehicle the player sits in is adopted as the bike
    ''' again after the next power-on.
    ''' </summary>
    Private lastPlayerVehHandle As Integer
    Private Shared soundsPath As String
    Private Shared useAltModel As Boolean
    Private Shared tickCounter As Short
    Private Shared bikeModel As Model
    Private Shared bikeModel2 As Model
    Private Shared remoteProp As Prop
    ''' <summary>
    ''' Kept to at most about 50 entries by tickEffects, which finishes the oldest entry when the
    ''' list grows past that.
    ''' </summary>
    Private Shared effects As List(Of GhostRider.TEffect) = New List(Of GhostRider.TEffect)
    ''' <summary>
    ''' Stored as a Double but converted back with CInt whenever it is put back on the player.
    ''' </summary>
    Private Shared savedWantedLevel As Double

    Private Sub powerOn(ByVal changeModel As Boolean)

        ' Nothing runs, not even the teardown of an existing rider, until isLoaded is set.
        If Not isLoaded Then
            Return
        End If

        ' Powering on again tears down the existing rider first. The model (when this power-on
        ' changed it) with its weapons, the clothes and the props are restored here, so the
        ' originalModel, weapons and backups saved below are the player's own, not the rider's.
        If activeRider IsNot Nothing Then
            If THelper.Exists(activeRider.bike) Then
                Dim vehBackup As GhostRider.TVehicleBackup = getVehicleBackup(activeRider.bike.Handle)
                If vehBackup IsNot Nothing Then
                    vehBackup.remove()
                    vehicleBackups.Remove(vehBackup)
                End If
            End If
            activeRider.remove()
            If powerChangedModel Then
                Native.Function.Call(45540521788082230L, New InputArgument() {Game.Player, originalModel.Hash})
                Script.Wait(500)
                THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
            End If
            clothesBackup.restoreCompVars(Game.Player.Character)
            propsBackup.restorePropVars(Game.Player.Character)
            riders.Remove(activeRider)
            activeRider = Nothing
        End If

        powerChangedModel = changeModel
        ini_File.WriteINIBool("lastPowerOnChangedModel", "general", powerChangedModel)

        ' The level saved here is put back right after the fade-in, so any wanted level gained
        ' during the transformation is discarded.
        GhostRider.savedWantedLevel = Game.Player.WantedLevel
        ' Turned off again after the animation waits, once the effects have ended.
        Game.Player.Character.IsInvincible = True
        ' About two thirds of calls kneel. For example, a draw of 0.5 kneels and a draw of 0.7
        ' plays the brave idle instead.
        Dim kneel As Boolean = rnd.NextDouble() < 0.66

        If kneel Then
            ' This loop has no time limit. It keeps replaying the animation every 100 ms or more
            ' until the animation is reported playing. The same holds for the brave idle loop.
            While Not THelper.anim_isPlayingPedAnim(Game.Player.Character, "misstrevor1", "ortega_stand_to_kneel_ort", 1.0)
                Script.Wait(10)
                If THelper.timeSinceLastAnimPlay() > 100.0 Then
                    ' In a vehicle the animation is played with the loop and unk1_air flags; on
                    ' foot only unk2_air is used.
                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        THelper.anim_playPedAnim(Game.Player.Character, "misstrevor1", "ortega_stand_to_kneel_ort", 8.0, THelper.animFlags.loop + THelper.animFlags.unk1_air, False)
                    Else
                        THelper.anim_playPedAnim(Game.Player.Character, "misstrevor1", "ortega_stand_to_kneel_ort", 8.0, THelper.animFlags.unk2_air, False)
                    End If
                End If
            End While
        Else
            While Not THelper.anim_isPlayingPedAnim(Game.Player.Character, "move_m@brave@idle_a", "idle_a", 1.0)
                Script.Wait(10)
                If THelper.timeSinceLastAnimPlay() > 100.0 Then
                    If THelper.Exists(Game.Player.Character.CurrentVehicle) Then
                        THelper.anim_playPedAnim(Game.Player.Character, "move_m@brave@idle_a", "idle_a", 8.0, THelper.animFlags.loop + THelper.animFlags.unk1_air, False)
                    Else
                        THelper.anim_playPedAnim(Game.Player.Character, "move_m@brave@idle_a", "idle_a", 8.0, THelper.animFlags.unk2_air, False)
                    End If
                End If
            End While
        End If

        Dim transformFx As List(Of Integer) = New List(Of Integer)()
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.SKEL_Spine3, "fire_wrecked_car_vent", "core", New Vector3(0.35F, 0.03F, (-0.05F)), New Vector3(0.0F, 90.0F, 0.0F), 0.55))
        ' The alpha is applied to whatever was added last, so each setAlpha must directly follow
        ' its add. The two drip effects at the end keep the default alpha.
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 0.5)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.SKEL_Head, "cs_agency_toaster_smoke", "cut_agencyheist", New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F), 2.0))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 0.5)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.PH_L_Hand, "cs_agency_toaster_smoke", "cut_agencyheist", New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F), 1.0))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 0.5)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.PH_R_Hand, "cs_agency_toaster_smoke", "cut_agencyheist", New Vector3(0.0F, 0.0F, 0.0F), New Vector3(0.0F, 0.0F, 0.0F), 1.0))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 0.5)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2F, 0.0F, 0.35F), New Vector3(0.0F, 90.0F, 0.0F), 0.0005))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 1.35)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2F, 0.15F, (-0.15F)), New Vector3(0.0F, 90.0F, 0.0F), 0.0005))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 1.35)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.SKEL_Head, "scr_ojdg4_boat_wreck_fire", "scr_oddjobtraffickingair", New Vector3(0.2F, (-0.15F), (-0.15F)), New Vector3(0.0F, 90.0F, 0.0F), 0.0005))
        THelper.ptfx_setAlpha(transformFx(transformFx.Count - 1), 1.35)
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.PH_L_Hand, "scr_sol1_fire_drip", "scr_martin1", New Vector3((-0.015F), 0.035F, 0.0F), New Vector3(0.0F, 0.0F, (-90.0F)), 1.5))
        transformFx.Add(THelper.ptfx_startOnPedBone(Game.Player.Character, Bone.PH_R_Hand, "scr_sol1_fire_drip", "scr_martin1", New Vector3((-0.015F), 0.035F, 0.0F), New Vector3(0.0F, 0.0F, (-90.0F)), 1.5))

        ' The kneel branch jumps its animation to 0.32, plays a long pain sound and waits 1500 ms.
        ' The idle branch waits 1000 ms. Both then play the same sound.
        If kneel Then
            THelper.anim_setAnimTime(Game.Player.Character, "misstrevor1", "ortega_stand_to_kneel_ort", 0.32)
            THelper.playPainSound(Game.Player.Character, THelper.TPainType.pain_long)
            Script.Wait(1500)
            THelper.play3DSound(soundsPath & "powersOn2.wav", Game.Player.Character, False, 0.75, 150.0)
        Else
            Script.Wait(1000)
            THelper.play3DSound(soundsPath & "powersOn2.wav", Game.Player.Character, False, 0.75, 150.0)
        End If

        ' The model swap, reseating and weapon restore below all happen after this fade-out and
        ' before one of the FadeScreenIn calls.
        Game.FadeScreenOut(500)
        Script.Wait(500)

        For Each item As Integer In transformFx

            ' A handle of -1 is skipped rather than passed to ptfx_stop.
            If item <> -1 Then
                THelper.ptfx_stop(item)
            End If
        Next

        Game.Player.Character.IsInvincible = False

        ' Any exception here is logged, but the steps after the Try still run, so the animations
        ' stop, the screen fades back in and the wanted level is restored.
        Try
            clothesBackup = New TClothesBackup(Game.Player.Character)
            propsBackup = New TClothesBackup(Game.Player.Character)
            clothesBackup.loadVars()
            propsBackup.loadProps()

            If useAltModel Then
                riderModel = riderModelAlt
            End If

            Dim ped As GTA.Ped = Nothing

            ' Up to three tries to create a test ped of the rider model, each followed by 100 ms,
            ' plus 1500 ms after a failed try. The first ped that exists is deleted at once. If
            ' all three fail, no error is raised and the code goes on.
            For i As Short = 1 To 3S
                ped = World.CreatePed(riderModel, THelper.getCreationPos(15.0, 15.0))
                Script.Wait(100)

                If THelper.Exists(ped) Then

                    ped.Delete()
                    Exit For
                End If
                Script.Wait(1500)
            Next

            ' originalHash is read before the model can change. saveUserWeapons below stores
            ' weapons under the current model hash, and restorePedWeapons after the swap must look them up
            ' under that same key after the swap.
            Dim originalHash As Integer = Game.Player.Character.Model.Hash
            Me.originalModel = Game.Player.Character.Model
            Dim vehicle As GTA.Vehicle = Game.Player.Character.CurrentVehicle
            Dim vehicleSeat As GTA.VehicleSeat = GTA.VehicleSeat.Driver

            If THelper.Exists(vehicle) Then

                ' A vehicle the player is linked to but not sitting in is dropped, so no reseating
                ' happens.
                If Not Game.Player.Character.IsSittingInVehicle(vehicle) Then
                    vehicle = Nothing
                Else

                    ' Seats -1 to 14 are scanned for the player. If none matches, the seat stays
                    ' Driver. The found seat is passed with the vehicle to SET_PED_INTO_VEHICLE, which
                    ' runs after the model change.
                    For seat As Short = -1S To 14S Step 1
                        Dim pedFromVehicleSeat As GTA.Ped = Native.Function.Call(Of GTA.Ped)(-4953716450117921946L, New InputArgument() {vehicle, seat})

                        If THelper.Exists(pedFromVehicleSeat) AndAlso pedFromVehicleSeat.Handle = Game.Player.Character.Handle Then
                            vehicleSeat = CType(seat, GTA.VehicleSeat)
                            Exit For
                        End If
                    Next
                End If
            End If

            THelper.saveUserWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)

            Script.Wait(100)

            ' Without a model change the rider is built on the player's own ped and model.
            If powerChangedModel Then
                Native.Function.Call(45540521788082230L, New InputArgument() {Game.Player, riderModel.Hash})
                Script.Wait(100)
            End If

            ' Created after the swap, so it wraps the ped that now has the rider model. It takes
            ' the attack mode stored in currentAttackMode.
            activeRider = New GhostRider.TGhostRider(Game.Player.Character)
            activeRider.startHeadFX()
            activeRider.attackMode = currentAttackMode
            riders.Add(activeRider)

            If THelper.Exists(vehicle) Then
                Native.Function.Call(-622889406250088899L, New InputArgument() {Game.Player.Character, vehicle, CInt(vehicleSeat)})
            End If

            Script.Wait(500)
            ' Makes sure the hidden remote prop exists. Its Boolean result is not checked here.
            GhostRider.createRemoteProp()
            ' Uses the hash read before the swap, because the weapons were saved under it and the
            ' current hash may now be the rider's.
            THelper.restorePedWeapons(Game.Player.Character, originalHash)
            THelper.reloadEntitiesAround(Game.Player.Character, 50.0, True, False, 100)
        Catch ex As Exception
            THelper.logMsg("GR Error: " & ex.Message, True, False, True, "", 0)
        End Try

        ' Both transformation animations are stopped, whichever one was chosen.
        THelper.anim_stopPedAnim(Game.Player.Character, "misstrevor1", "ortega_stand_to_kneel_ort", 2.0)
        THelper.anim_stopPedAnim(Game.Player.Character, "move_m@brave@idle_a", "idle_a", 2.0)

        ' The knee-down recovery animation runs only after a kneel and only on foot. The fade-in
        ' waits until that animation is reported playing, and the method then waits for it to end.
        If kneel AndAlso Not THelper.Exists(Game.Player.Character.CurrentVehicle) Then

            While Not THelper.anim_isPlayingPedAnim(Game.Player.Character, "nm@recover@", "nm_r_knee_down_recoveries", 1.0)
                Script.Wait(5)
                If THelper.timeSinceLastAnimPlay() > 100.0 Then THelper.anim_playPedAnim(Game.Player.Character, "nm@recover@", "nm_r_knee_down_recoveries", 20.0, THelper.animFlags.unk2_air, False)
            End While

            Game.FadeScreenIn(200)
            Game.Player.WantedLevel = CInt(GhostRider.savedWantedLevel)

            While THelper.anim_isPlayingPedAnim(Game.Player.Character, "nm@recover@", "nm_r_knee_down_recoveries", 0.4)
                Script.Wait(5)
            End While

            THelper.anim_stopPedAnim(Game.Player.Character, "nm@recover@", "nm_r_knee_down_recoveries", 2.0)
        Else
            Game.FadeScreenIn(200)
            Game.Player.WantedLevel = CInt(GhostRider.savedWantedLevel)
        End If

        Native.Function.Call(-5134454549476615409L, New InputArgument() {Game.Player.Character})
    End Sub

    Private Sub powerOff()

        ' Without an active rider there is nothing to restore, so no fade or wanted-level change
        ' happens.
        If activeRider Is Nothing Then
            Return
        End If

        GhostRider.savedWantedLevel = Game.Player.WantedLevel
        Game.FadeScreenOut(500)
        Script.Wait(500)

        Try

            ' The backup for the rider's current bike is removed from vehicleBackups through the
            ' same handle search used when it was added.
            If THelper.Exists(activeRider.bike) Then
                Dim vehBackup As GhostRider.TVehicleBackup = getVehicleBackup(activeRider.bike.Handle)

                If vehBackup IsNot Nothing Then
                    vehBackup.remove()
                    vehicleBackups.Remove(vehBackup)
                End If
            End If

            ' Each penance stare is finished from the last index down before the list is cleared.
            For i As Short = CShort(activeRider.penanceStareList.Count - 1) To 0S Step -1
                activeRider.penanceStareList(i).finish()
            Next

            activeRider.penanceStareList.Clear()

            ' Waits up to 2000 ms, in 10 ms steps, for the player to leave the vehicle. If still
            ' inside after that, the tasks are cleared immediately.
            If THelper.Exists(Game.Player.Character.CurrentVehicle) AndAlso Game.Player.Character.IsSittingInVehicle() Then
                Game.Player.Character.Task.ClearAll()
                Native.Function.Call(-3180721793039024638L, New InputArgument() {Game.Player.Character, Game.Player.Character.CurrentVehicle, 4096})
                THelper.resetTimeOut()

                While THelper.Exists(Game.Player.Character.CurrentVehicle) AndAlso Not THelper.timedOut(2000)
                    Script.Wait(10)
                End While

                If THelper.Exists(Game.Player.Character.CurrentVehicle) Then Game.Player.Character.Task.ClearAllImmediately()
            End If

            ' The rider is removed before the model swap, so its removal acts on the ped that
            ' still has the rider model.
            activeRider.remove()

            If powerChangedModel Then
                Native.Function.Call(45540521788082230L, New InputArgument() {Game.Player, originalModel.Hash})
                Script.Wait(500)
            End If

            ' Runs after the swap back, so the current hash is the original model's, which is the
            ' key the weapons were saved under in powerOn. If no swap happened, the hash never
            ' changed.
            THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
            ' Props are cleared first so that only the props in propsBackup are put back.
            THelper.clearPedProps(Game.Player.Character)
            clothesBackup.restoreCompVars(Game.Player.Character)
            propsBackup.restorePropVars(Game.Player.Character)
            riders.Remove(activeRider)
        Catch e As Exception
        End Try

        ' Runs even when the Try failed, so the wanted level, the fade-in and the clearing of
        ' activeRider always happen.
        Game.Player.WantedLevel = CInt(GhostRider.savedWantedLevel)
        Game.FadeScreenIn(500)

        activeRider = Nothing
    End Sub

    ''' <summary>
    ''' True when the entity's model matches either of the two bike models.
    ''' </summary>
    Private Shared Function isBikeModel(ByVal ent As Entity) As Boolean
        Return ent.Model.Hash = GhostRider.bikeModel.Hash OrElse ent.Model.Hash = GhostRider.bikeModel2.Hash
    End Function

    ''' <summary>
    ''' Creates the prop only when it is missing and returns whether it exists afterwards, so
    ''' repeated calls reuse the same hidden, frozen prop at the origin with collision turned off.
    ''' </summary>
    Private Shared Function createRemoteProp() As Boolean

        If Not THelper.Exists(GhostRider.remoteProp) Then
            GhostRider.remoteProp = World.CreateProp(New Model("prop_cs_remote_01"), Vector3.Zero, False, False)
            Script.Wait(10)

            If THelper.Exists(GhostRider.remoteProp) Then

                With GhostRider.remoteProp
                    .FreezePosition = True
                    .Position = Vector3.Zero
                    .IsVisible = False
                    THelper.setCollision(GhostRider.remoteProp, False, True)
                End With
            End If
        End If

        Return THelper.Exists(GhostRider.remoteProp)
    End Function

    Private Sub tickVehicles()

        ' Vehicle scanning for riders runs only when mGhostRiderPedModelTimer is a multiple of 100. Backups
        ' tick on every call.
        If mGhostRiderPedModelTimer Mod 100 = 0 Then

            For Each item As GhostRider.TGhostRider In riders

                ' An exception from one rider is swallowed, so the other riders are still scanned.
                Try

                    ' A backup is made only when a rider sits in a vehicle whose handle differs
                    ' from their lastVehHandle and no backup for that handle exists yet. Backups
                    ' whose bOk is false are thrown away.
                    If THelper.Exists(item.user.CurrentVehicle) AndAlso item.user.IsSittingInVehicle(item.user.CurrentVehicle) AndAlso item.user.CurrentVehicle.Handle <> item.lastVehHandle Then
                        item.lastVehHandle = item.user.CurrentVehicle.Handle
                        Dim carBackup As GhostRider.TVehicleBackup = getVehicleBackup(item.user.CurrentVehicle.Handle)

                        If carBackup Is Nothing Then
                            carBackup = New GhostRider.TVehicleBackup(item.user.CurrentVehicle)

                            If carBackup.bOk Then vehicleBackups.Add(carBackup)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        For Each backup As GhostRider.TVehicleBackup In vehicleBackups
            backup.tick()
        Next

        ' The first time the player sits in a vehicle other than the last adopted one, it becomes
        ' the rider's bike and the player switches to unarmed. For example, vehicle 42 is adopted,
        ' power-off sets -1, and after the next power-on 42 is adopted again.
        If activeRider IsNot Nothing Then
            Dim currentVehicle As GTA.Vehicle = Game.Player.Character.CurrentVehicle

            If THelper.Exists(currentVehicle) AndAlso currentVehicle.Handle <> lastPlayerVehHandle AndAlso Game.Player.Character.IsSittingInVehicle(currentVehicle) Then
                lastPlayerVehHandle = currentVehicle.Handle
                activeRider.bike = currentVehicle
                Game.Player.Character.Weapons.Select(WeaponHash.Unarmed)
            End If
        Else
            lastPlayerVehHandle = -1
        End If
    End Sub

    ''' <summary>
    ''' Linear search that ignores backups whose vehicle no longer exists. It returns Nothing when
    ''' no live backup has the handle.
    ''' </summary>
    Private Function getVehicleBackup(ByVal vehHandle As Integer) As GhostRider.TVehicleBackup

        For Each item As GhostRider.TVehicleBackup In vehicleBackups

            If THelper.Exists(item.veh) AndAlso item.veh.Handle = vehHandle Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Private Sub tickEffects()

        ' Iterates from the end so that RemoveAt does not shift effects that have not been visited
        ' yet. After its tick, an effect whose id is 0 is dropped.
        For i As Integer = GhostRider.effects.Count - 1 To 0 Step -1
            GhostRider.effects(i).tick()

            If GhostRider.effects(i).id = 0 Then
                GhostRider.effects.RemoveAt(i)
            End If
        Next

        ' Only one effect is trimmed per call. For example, a list of 53 drops its oldest effect
        ' and becomes 52, shrinking by one on each later tick.
        If GhostRider.effects.Count > 50 Then
            GhostRider.effects(0).finish()
            GhostRider.effects.RemoveAt(0)
        End If

    End Sub

    Private Sub setChromeColors(ByVal veh As Vehicle)

        ' Does nothing for a vehicle that does not exist. Otherwise the lights are turned off,
        ' both colours are set to chrome and any custom colours are cleared.
        If THelper.Exists(veh) Then
            veh.LightsOn = False
            veh.PrimaryColor = VehicleColor.Chrome
            veh.SecondaryColor = VehicleColor.Chrome
            veh.ClearCustomPrimaryColor()
            veh.ClearCustomSecondaryColor()
        End If
    End Sub

End Class
