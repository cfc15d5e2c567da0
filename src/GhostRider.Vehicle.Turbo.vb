' Runs a timed boost for the rider's vehicle and adds extra braking, all through fields shared
' within TVehicleBackup. turboTick is meant to be called repeatedly; on each call it either drives
' the boost or restores normal power. The first boosting call starts the particle effects and
' gives a one-time velocity kick. Later calls only push the vehicle, until the 200 ms window since
' turboTime runs out.
Imports System.Math
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class GhostRider
    Inherits Script

    Partial Private Class TVehicleBackup

        ''' <summary>
        ''' For example, if turboTime was set 150 ms ago, the boost runs; if it was set 250 ms ago,
        ''' power drops back to 5 in wall mode or 3 otherwise.
        ''' </summary>
        Private Sub turboTick()
            ' Boost only runs while less than 200 ms have passed since turboTime; otherwise the else
            ' branch restores normal power.
            If Now.Subtract(turboTime).TotalMilliseconds < 200 Then
                turboOn = True
                Native.Function.Call(Hash.MODIFY_VEHICLE_TOP_SPEED, veh, 15.0)
                Native.Function.Call(Hash.SET_VEHICLE_CHEAT_POWER_INCREASE, veh, 15.0)
                Dim forceVector As Vector3 = THelper.RotationToDirection(veh.Rotation)
                ' Zeroing Z keeps the push horizontal. The vector is not renormalized, so a
                ' pitched vehicle gets a slightly weaker push.
                forceVector.Z = 0.0F
                ' turboStarting limits the effects and the velocity kick to the first call of a boost; the
                ' else branch sets it back to True.
                If turboStarting Then
                    turboFlameFx = THelper.ptfx_startOnEntity(veh, "scr_fin_fire_petrol_trev", "scr_finale1", Vector3.RelativeBottom * 0.2F, Vector3.Zero, 0.1)
                    turboStarting = False
                    ' An index of -1 means the model has no "exhaust" bone. In that case the
                    ' effect is placed 0.12 below "seat_f" and 0.1 behind it along the heading.
                    If THelper.getEntityBoneIndexByName(veh, "exhaust") > -1 Then
                        Dim boneCoord As Vector3 = THelper.getEntityBoneCoord(veh, "exhaust")
                        ' The bone's world position is turned into an offset relative to the
                        ' vehicle before the effect is attached.
                        turboFx.Add(THelper.ptfx_startOnEntity(veh, "ent_ray_paleto_gas_debris_trails", "des_gas_station", veh.GetOffsetFromWorldCoords(boneCoord), New Vector3(0.0F, 0.0F, -90.0F), 0.5))
                    Else
                        Dim boneCoord As Vector3 = THelper.getEntityBoneCoord(veh, "seat_f") + Vector3.WorldDown * 0.12F + THelper.RotationToDirection(veh.Rotation) * (-0.1F)
                        turboFx.Add(THelper.ptfx_startOnEntity(veh, "ent_ray_paleto_gas_debris_trails", "des_gas_station", veh.GetOffsetFromWorldCoords(boneCoord), New Vector3(0.0F, 0.0F, -90.0F), 0.5))
                    End If
                    For i As Short = 2 To 4
                        If THelper.getEntityBoneIndexByName(veh, "exhaust_" & i) > -1 Then
                            Dim boneCoord As Vector3 = THelper.getEntityBoneCoord(veh, "exhaust_" & i)
                            ' A zero coordinate is treated as an unusable bone and gets no effect.
                            If boneCoord <> Vector3.Zero Then
                                turboFx.Add(THelper.ptfx_startOnEntity(veh, "ent_ray_paleto_gas_debris_trails", "des_gas_station", veh.GetOffsetFromWorldCoords(boneCoord), New Vector3(0.0F, 0.0F, -90.0F), 0.5))
                            End If
                        End If
                    Next
                    turboFx.Add(THelper.ptfx_startOnEntity(veh, "ent_amb_fire_ring", "core", Vector3.Zero, New Vector3(0.0F, 0.0F, 0.0F), 0.001))
                    ' This kick applies to getVeh, which may be the jet ski, while the power
                    ' natives above always target veh.
                    getVeh().Velocity += forceVector * 15.0F
                End If
                ' The flame is started again whenever its handle reads -1, even after the first
                ' call.
                If turboFlameFx = -1 Then
                    turboFlameFx = THelper.ptfx_startOnEntity(veh, "scr_fin_fire_petrol_trev", "scr_finale1", Vector3.RelativeBottom * 0.2F, Vector3.Zero, 0.1)
                End If
                getVeh().ApplyForce(forceVector * 0.25F)
            Else
                If turboOn Then stopTurbo()

                turboOffTime = Now
                turboStarting = True
                If inWallMode Then
                    Native.Function.Call(Hash.MODIFY_VEHICLE_TOP_SPEED, veh, 5.0)
                    Native.Function.Call(Hash.SET_VEHICLE_CHEAT_POWER_INCREASE, veh, 5.0)
                Else
                    Native.Function.Call(Hash.MODIFY_VEHICLE_TOP_SPEED, veh, 3.0)
                    Native.Function.Call(Hash.SET_VEHICLE_CHEAT_POWER_INCREASE, veh, 3.0)
                End If
            End If
        End Sub

        Public Function getVeh() As Vehicle
            If THelper.Exists(tmpJetSki) Then
                Return tmpJetSki
            Else
                Return veh
            End If
        End Function

        Public Sub extraBrakeForce()
            ' Each qualifying call cuts speed by 1%, so 20 becomes 19.8. Nothing changes at 4 or
            ' below, or when any wheel is off the ground.
            If veh.IsOnAllWheels AndAlso veh.Velocity.Length() > 4.0F Then
                veh.Velocity *= 0.99F
            End If
        End Sub
    End Class
End Class
