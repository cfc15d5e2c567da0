Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' The project's helpers over the game's API: entity tests, animations, particle effects, sounds,
''' damage, controls, geometry, and the target search over a cache of nearby entities.
''' </summary>
Public Module THelper
    ''' <summary>
    ''' Control ids, cast to Integer and passed with pad 0 to the control natives by toggleControl,
    ''' isButtonPressed and isButtonJustPressed; toggleMenuControl switches four of them together.
    ''' </summary>
    Public Enum controls
        INPUT_WEAPON_WHEEL_NEXT = 14
        INPUT_CHARACTER_WHEEL = 19
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ENTER = 23
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_SELECT_WEAPON = 37
        INPUT_PICKUP = 38
        INPUT_COVER = 44
        INPUT_RELOAD = 45
        INPUT_TALK = 46
        INPUT_CONTEXT = 51
        INPUT_DIVE = 55
        INPUT_VEH_MOVE_LEFT_ONLY = 63
        INPUT_VEH_MOVE_RIGHT_ONLY = 64
        INPUT_VEH_AIM = 68
        INPUT_VEH_ATTACK = 69
        INPUT_VEH_ACCELERATE = 71
        INPUT_VEH_BRAKE = 72
        INPUT_VEH_EXIT = 75
        INPUT_VEH_NEXT_RADIO = 81
        INPUT_VEH_PREV_RADIO = 82
        INPUT_VEH_RADIO_WHEEL = 85
        INPUT_VEH_SUB_PITCH_DOWN_ONLY = 128
        INPUT_VEH_SUB_DESCEND = 132
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_PARACHUTE_DEPLOY = 144
        INPUT_PARACHUTE_DETACH = 145
        INPUT_SELECT_WEAPON_UNARMED = 157
        INPUT_SELECT_WEAPON_MELEE = 158
        INPUT_SELECT_WEAPON_HANDGUN = 159
        INPUT_SELECT_WEAPON_SHOTGUN = 160
        INPUT_SELECT_WEAPON_SMG = 161
        INPUT_SELECT_WEAPON_AUTO_RIFLE = 162
        INPUT_SELECT_WEAPON_SNIPER = 163
        INPUT_SELECT_WEAPON_HEAVY = 164
        INPUT_SELECT_WEAPON_SPECIAL = 165
        INPUT_CELLPHONE_UP = 172
        INPUT_CELLPHONE_DOWN = 173
        INPUT_CELLPHONE_RIGHT = 175
        INPUT_FRONTEND_PAUSE = 199
        INPUT_INTERACTION_MENU = 244
        INPUT_ATTACK2 = 257
    End Enum
    ' TASK_PLAY_ANIM flag bits. unk1_air (8) neither loops nor holds; unk2_air holds the last frame.
    Public Enum animFlags
        ''' <summary>
        ''' Bit values meant to be combined with Or and passed as the Integer flags argument of
        ''' anim_playPedAnim.
        ''' </summary>
        normal = 0
        ''' <summary>
        ''' [loop] and repeat share the value 1, so they name the same bit and combining them adds
        ''' nothing.
        ''' </summary>
        [loop] = 1
        repeat = 1
        unk2_air = 2
        unk1_air = 8
        UpperBodyOnly = 16
        AllowRotation = 32
    End Enum
    ''' <summary>
    ''' Cast to Integer as the decal type argument of addDecal.
    ''' </summary>
    Public Enum TDecalTypes
        burn2 = 4422
        burn4 = 4424
        bang_concrete_bang = 5000
        bang_bullet_bang = 5002
    End Enum
    ' Plain numbering: no caller fixes the PLAY_PAIN and TASK_VEHICLE_TEMP_ACTION ids.
    Public Enum TPainType
        ''' <summary>
        ''' The members take the implicit values 0 and 1, which playPainSound passes through CInt.
        ''' </summary>
        pain_long
        pain_small_fall
    End Enum
    ''' <summary>
    ''' Implicit values 0 and 1, passed through CInt as the action argument of taskVehTempAction.
    ''' </summary>
    Public Enum vehTempAction
        accelerate_fast
        accelerate_neutral
    End Enum
    ''' <summary>
    ''' Cast to Integer as the explosion type by addExplosion, for both the owned and the unowned
    ''' call.
    ''' </summary>
    Public Enum TExplosionType
        PetrolPump = 9
    End Enum

    ''' <summary>
    ''' One sound started by play3DSound; update3DSoundPos checks ent and range each call, and a
    ''' looped sound gets endTime DateTime.MaxValue, so only the entity or the range can end it.
    ''' </summary>
    Private Class TSound
        Public player As System.Media.SoundPlayer
        Public ent As Entity
        Public range As Double
        Public endTime As DateTime
    End Class
    ''' <summary>
    ''' One pending ragdoll block; knockOffBlocked records whether avoidRagdoll also changed the
    ''' knock-off setting, so allowRagdoll resets only what was changed.
    ''' </summary>
    Private Class TRagdollBlock
        Public ped As Ped
        Public until As DateTime
        Public knockOffBlocked As Boolean
        Public restore As Boolean
    End Class

    ''' <summary>
    ''' Time of the most recent anim_playPedAnim on any ped; MinValue until the first play, so
    ''' timeSinceLastAnimPlay starts out very large.
    ''' </summary>
    Private lastAnimPlay As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Per-ped play times keyed by handle; helper_tick drops entries older than 10 s.
    ''' </summary>
    Private lastAnimPlayByHandle As New Dictionary(Of Integer, DateTime)
    ''' <summary>
    ''' Start of the single shared timer read by timedOut; set when the module loads and again by
    ''' each resetTimeOut.
    ''' </summary>
    Private timeOutStart As DateTime = Now
    ''' <summary>
    ''' Replaced whole by reloadEntitiesAround, pruned of deleted entities by helper_tick, and
    ''' scanned by getTargetedEntity.
    ''' </summary>
    Private entityCache As New List(Of Entity)
    ''' <summary>
    ''' Range of the last reload; while it is 0 the depth limit in getTargetedEntity is only the
    ''' camera-to-source distance.
    ''' </summary>
    Private entityCacheRange As Double = 0
    ''' <summary>
    ''' Live players from play3DSound; they stay here until update3DSoundPos stops and disposes
    ''' them.
    ''' </summary>
    Private sounds As New List(Of TSound)
    ''' <summary>
    ''' At most one block per ped handle; a new avoidRagdoll on the same ped replaces the earlier
    ''' entry.
    ''' </summary>
    Private ragdollBlocks As New Dictionary(Of Integer, TRagdollBlock)
    ''' <summary>
    ''' Save key to (weapon hash to ammo count), written by saveUserWeapons and read by
    ''' restorePedWeapons.
    ''' </summary>
    Private savedWeapons As New Dictionary(Of Integer, Dictionary(Of Integer, Integer))

    '--- entity tests
    Public Function Exists(ent As Entity) As Boolean
        ' AndAlso short-circuits, so a Nothing entity never reaches the native and simply gives
        ' False.
        Return ent IsNot Nothing AndAlso Native.Function.Call(Of Boolean)(Hash.DOES_ENTITY_EXIST, ent)
    End Function
    Public Function isPed(ent As Entity) As Boolean
        ' Each type test starts with Exists, so Nothing or a deleted entity gives False instead of
        ' reaching the native.
        Return Exists(ent) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_A_PED, ent)
    End Function
    Public Function isVehicle(ent As Entity) As Boolean
        Return Exists(ent) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_A_VEHICLE, ent)
    End Function
    Public Function isObject(ent As Entity) As Boolean
        Return Exists(ent) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_AN_OBJECT, ent)
    End Function

    '--- animations
    Public Sub anim_requestDict(dict As String, asAnimDict As Boolean, asClipSet As Boolean)
        ' Both requests may be made for one name; a request only starts loading and does not wait
        ' for it.
        If asAnimDict Then Native.Function.Call(Hash.REQUEST_ANIM_DICT, dict)
        If asClipSet Then Native.Function.Call(Hash.REQUEST_CLIP_SET, dict)
    End Sub
    Public Sub anim_playPedAnim(ped As Entity, dict As String, name As String, blendIn As Double, flags As Integer, lockPos As Boolean)
        ' The dictionary is requested again on every call, but the task is issued in the same call
        ' without waiting for the load.
        Native.Function.Call(Hash.REQUEST_ANIM_DICT, dict)
        ' Blend out is the negation of blend in (8 gives 8 and -8), duration -1, and lockPos fills
        ' all three lock arguments.
        Native.Function.Call(Hash.TASK_PLAY_ANIM, ped, dict, name, CSng(blendIn), CSng(-blendIn), -1, flags, 0.0F, lockPos, lockPos, lockPos)
        ' Both timers take the same Now value, so the global and the per-ped time agree for this
        ' play.
        lastAnimPlay = Now
        lastAnimPlayByHandle(ped.Handle) = lastAnimPlay
    End Sub
    ''' <summary>True while the clip plays and its time (0..1) is not past maxTime.</summary>
    Public Function anim_isPlayingPedAnim(ped As Entity, dict As String, name As String, maxTime As Double) As Boolean
        ' Exists is checked first; maxTime 1 accepts the whole clip, while 0.5 turns False once
        ' the clip passes halfway.
        Return Exists(ped) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, name, 3) AndAlso anim_getAnimTime(ped, dict, name) <= maxTime
    End Function
    Public Sub anim_stopPedAnim(ped As Entity, dict As String, name As String, blendOut As Double)
        Native.Function.Call(Hash.STOP_ANIM_TASK, ped, dict, name, CSng(blendOut))
    End Sub
    Public Function anim_getAnimTime(ped As Entity, dict As String, name As String) As Double
        ' The native's Single is widened to Double; callers compare it with fractions such as
        ' maxTime.
        Return Native.Function.Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name)
    End Function
    Public Sub anim_setAnimSpeed(ped As Entity, dict As String, name As String, speed As Double)
        Native.Function.Call(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, name, CSng(speed))
    End Sub
    Public Sub anim_setAnimTime(ped As Entity, dict As String, name As String, time As Double)
        Native.Function.Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, dict, name, CSng(time))
    End Sub
    ''' <summary>Milliseconds since the last anim_playPedAnim on ped, or on any ped without one.</summary>
    Public Function timeSinceLastAnimPlay(Optional ped As Entity = Nothing) As Double
        Dim last As DateTime = lastAnimPlay
        If ped IsNot Nothing Then lastAnimPlayByHandle.TryGetValue(ped.Handle, last) ' MinValue when none was played
        ' With no recorded play, last is MinValue and the result is huge, so "more than N ms ago"
        ' checks pass.
        Return Now.Subtract(last).TotalMilliseconds
    End Function

    '--- particle effects (looped handles; -1 = none)
    Public Sub ptfx_requestAsset(asset As String)
        Native.Function.Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub
    ''' <summary>
    ''' Maps any non-positive handle from the looped start natives to -1, the module's "none" value,
    ''' which the setters and ptfx_stop skip.
    ''' </summary>
    Private Function fxHandle(h As Integer) As Integer
        Return If(h > 0, h, -1)
    End Function
    Public Function ptfx_startOnPedBone(ped As Entity, boneId As Integer, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Integer
        ' USE_PARTICLE_FX_ASSET selects the asset for the next start call, so every start function
        ' selects it again; load the asset beforehand with ptfx_requestAsset.
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return fxHandle(Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_PED_BONE, fx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, boneId, CSng(scale), False, False, False))
    End Function
    Public Function ptfx_startOnEntity(ent As Entity, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Integer
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return fxHandle(Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY, fx, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False))
    End Function
    ''' <summary>
    ''' Takes an entity bone index, such as getEntityBoneIndexByName returns, whereas
    ''' ptfx_startOnPedBone takes a ped bone id.
    ''' </summary>
    Public Function ptfx_startOnEntityBone(ent As Entity, fx As String, asset As String, boneIndex As Integer, offset As Vector3, rot As Vector3, scale As Double) As Integer
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return fxHandle(Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE, fx, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, boneIndex, CSng(scale), False, False, False))
    End Function
    ''' <summary>
    ''' Non-looped effects give only a success flag and no handle; the colour and alpha setters
    ''' reach them with handle -1.
    ''' </summary>
    Public Function ptfx_triggerOnEntity(ent As Entity, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Boolean
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return Native.Function.Call(Of Boolean)(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fx, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Function
    Public Function ptfx_triggerOnPedBone(ped As Entity, boneId As Integer, fx As String, asset As String, offset As Vector3, rot As Vector3, scale As Double) As Boolean
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        Return Native.Function.Call(Of Boolean)(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, boneId, CSng(scale), False, False, False)
    End Function
    ''' <summary>Handle -1 acts on the effect just triggered.</summary>
    Public Sub ptfx_setAlpha(handle As Integer, alpha As Double)
        ' fxHandle also turns a failed looped start into -1, so such a handle takes this branch
        ' too.
        If handle = -1 Then
            Native.Function.Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        Else
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, handle, CSng(alpha))
        End If
    End Sub
    Public Sub ptfx_setColor(handle As Integer, r As Double, g As Double, b As Double)
        If handle = -1 Then
            Native.Function.Call(Hash.SET_PARTICLE_FX_NON_LOOPED_COLOUR, CSng(r), CSng(g), CSng(b))
        Else
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, handle, CSng(r), CSng(g), CSng(b), False)
        End If
    End Sub
    Public Sub ptfx_setScale(handle As Integer, scale As Double)
        ' Scale and offsets have only a looped form, so handle -1 does nothing here.
        If handle <> -1 Then Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, handle, CSng(scale))
    End Sub
    Public Sub ptfx_setOffset(handle As Integer, offset As Vector3, rot As Vector3)
        ' Offsets are relative to whatever the effect was started on, in the same form as the
        ' start call's offset and rot.
        If handle <> -1 Then Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, handle, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z)
    End Sub
    Public Sub ptfx_stop(handle As Integer)
        ' A -1 handle is ignored, so a caller can store -1 after stopping and repeat the call
        ' without effect.
        If handle <> -1 Then Native.Function.Call(Hash.STOP_PARTICLE_FX_LOOPED, handle, False)
    End Sub

    '--- sounds
    ''' <summary>
    ''' Plays a wav file for an entity within range of the camera. 16-bit samples are scaled by the
    ''' volume, fading with the distance; update3DSoundPos stops it when the entity leaves the range.
    ''' </summary>
    Public Sub play3DSound(file As String, ent As Entity, loopSound As Boolean, volume As Double, range As Double)
        ' All early exits come before the file is read, so an entity out of range costs no disk
        ' access.
        If Not Exists(ent) Then Exit Sub
        Dim dist As Double = ent.Position.DistanceTo(GameplayCamera.Position)
        If dist > range OrElse Not System.IO.File.Exists(file) Then Exit Sub
        Dim b As Byte() = System.IO.File.ReadAllBytes(file)
        ' Parsing starts at byte 12, past the 4-byte RIFF tag, the 4-byte size and the WAVE tag;
        ' each chunk is a 4-byte id plus a little-endian Int32 size.
        Dim p As Integer = 12, byteRate As Integer = 0, bits As Integer = 0, dataStart As Integer = -1, dataLen As Integer = 0
        ' Stops at the first data chunk or when fewer than 8 bytes remain for a chunk header.
        While p + 8 <= b.Length AndAlso dataStart < 0
            Dim size As Integer = BitConverter.ToInt32(b, p + 4)
            Select Case System.Text.Encoding.ASCII.GetString(b, p, 4)
                Case "fmt "
                    ' The fmt body starts at p+8, so the byte rate at body offset 4 is p+12 and
                    ' the bits per sample at body offset 14 is p+22.
                    byteRate = BitConverter.ToInt32(b, p + 12)
                    bits = BitConverter.ToInt16(b, p + 22)
                Case "data"
                    dataStart = p + 8
                    ' The declared size is clipped to the bytes present: 100000 declared with
                    ' 60000 left gives 60000.
                    dataLen = System.Math.Min(size, b.Length - dataStart)
            End Select
            ' Skips the 8-byte header, the body and a pad byte for odd sizes (size 17 moves p by
            ' 26); Max keeps a negative size from moving p backwards.
            p += 8 + System.Math.Max(0, size) + (size And 1)
        End While
        ' byteRate is the divisor for the duration below; since the loop stops at data, a fmt
        ' chunk placed after data leaves it 0 and nothing plays.
        If dataStart < 0 OrElse byteRate <= 0 Then Exit Sub
        ' Linear fade fixed at start: volume 1, range 50, distance 10 gives 0.8; the level does
        ' not follow later movement.
        Dim vol As Double = volume * (1 - dist / range)
        ' Only 16-bit samples are scaled; other bit depths play at the file's own level.
        If bits = 16 Then
            ' Two bytes per step; the bound dataStart+dataLen-2 keeps the last read inside the
            ' data, and an odd trailing byte is left as is.
            For i As Integer = dataStart To dataStart + dataLen - 2 Step 2
                Dim s As Integer = CInt(BitConverter.ToInt16(b, i) * vol)
                ' Clamping matters when volume is above 1: a sample of 20000 at vol 2 would be
                ' 40000 and becomes 32767.
                BitConverter.GetBytes(CShort(System.Math.Max(-32768, System.Math.Min(32767, s)))).CopyTo(b, i)
            Next
        End If
        ' The whole edited file, header included, is the stream; endTime is dataLen/byteRate
        ' seconds, so 176400 bytes at byte rate 176400 end after 1000 ms.
        Dim snd As New TSound With {.player = New System.Media.SoundPlayer(New System.IO.MemoryStream(b)), .ent = ent, .range = range,
            .endTime = If(loopSound, DateTime.MaxValue, Now.AddMilliseconds(1000.0 * dataLen / byteRate))}
        ' SoundPlayer.Play and PlayLooping return at once and play in the background, so the
        ' caller is not blocked.
        If loopSound Then snd.player.PlayLooping() Else snd.player.Play()
        sounds.Add(snd)
    End Sub
    ''' <summary>Stops the play3DSound sounds whose entity is gone or out of range, and drops finished ones.</summary>
    Public Sub update3DSoundPos()
        ' Walks backwards so RemoveAt does not shift an unvisited entry into the current index.
        For i As Integer = sounds.Count - 1 To 0 Step -1
            Dim s As TSound = sounds(i)
            ' endTime is tested first and Exists before Position, so a deleted entity is never
            ' asked for its position.
            If Now > s.endTime OrElse Not Exists(s.ent) OrElse s.ent.Position.DistanceTo(GameplayCamera.Position) > s.range Then
                s.player.Stop()
                s.player.Dispose()
                sounds.RemoveAt(i)
            End If
        Next
    End Sub
    Public Sub playPainSound(ped As Entity, type As TPainType)
        ' The enum becomes 0 or 1; the two trailing zeros are passed unchanged.
        Native.Function.Call(Hash.PLAY_PAIN, ped, CInt(type), 0, 0)
    End Sub
    Public Sub playScream(ped As Entity)
        ' Only peds get the speech call; any other entity, or Nothing, is ignored.
        If isPed(ped) Then Native.Function.Call(Hash.PLAY_PED_AMBIENT_SPEECH_NATIVE, ped, "GENERIC_FRIGHTENED_HIGH", "SPEECH_PARAMS_FORCE_SHOUTED")
    End Sub
    Public Sub playSoundFromEntity(soundId As Integer, name As String, ent As Entity, soundSet As String)
        Native.Function.Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, name, ent, soundSet, False, 0)
    End Sub

    '--- damage, ragdoll, proofs, collision, attachment
    Public Sub damagePed(ped As Entity, amount As Integer, armorFirst As Integer)
        ' Any nonzero armorFirst becomes True.
        Native.Function.Call(Hash.APPLY_DAMAGE_TO_PED, ped, amount, armorFirst <> 0)
    End Sub
    Public Sub setPedToRagdoll(ped As Entity, time1 As Integer, time2 As Integer, type As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, type, b1, b2, b3)
    End Sub
    ''' <summary>
    ''' The ped cannot ragdoll (nor, unless allowKnockOff, be knocked off its vehicle) for ms from now.
    ''' avoidRagdollTick gives both back when the time is up if restore is set; allowRagdoll at once.
    ''' </summary>
    Public Sub avoidRagdoll(ped As Ped, ms As Integer, allowKnockOff As Boolean, restore As Boolean)
        If Not Exists(ped) Then Exit Sub
        ' Turned off at once; it comes back only through allowRagdoll, called directly or by
        ' avoidRagdollTick when restore is set.
        Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, ped, False)
        If Not allowKnockOff Then Native.Function.Call(Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, ped, 1)
        ' Replacing an existing entry keeps only the latest settings: if an earlier call blocked
        ' knock-off and this one allows it, allowRagdoll will not reset knock-off.
        ragdollBlocks(ped.Handle) = New TRagdollBlock With {.ped = ped, .until = Now.AddMilliseconds(ms), .knockOffBlocked = Not allowKnockOff, .restore = restore}
    End Sub
    Public Sub avoidRagdollTick()
        ' Iterates over a copy because entries are removed inside the loop and a Dictionary cannot
        ' change while enumerated.
        For Each k As TRagdollBlock In New List(Of TRagdollBlock)(ragdollBlocks.Values)
            If Not Exists(k.ped) Then
                ' A deleted ped's entry is dropped without any native call; the wrapper still
                ' holds its handle for the key.
                ragdollBlocks.Remove(k.ped.Handle)
            ElseIf Now > k.until Then
                ' Without restore the entry is dropped and the ped stays unable to ragdoll until
                ' allowRagdoll is called.
                If k.restore Then allowRagdoll(k.ped) Else ragdollBlocks.Remove(k.ped.Handle)
            End If
        Next
    End Sub
    Public Sub allowRagdoll(ped As Ped)
        Dim k As TRagdollBlock = Nothing
        If ragdollBlocks.TryGetValue(ped.Handle, k) Then
            ' Removing the entry first means the next avoidRagdollTick no longer sees this ped.
            ragdollBlocks.Remove(ped.Handle)
            If k.knockOffBlocked Then Native.Function.Call(Hash.SET_PED_CAN_BE_KNOCKED_OFF_VEHICLE, ped, 0)
        End If
        ' Ragdoll is re-enabled even when no block was recorded for this ped.
        Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, ped, True)
    End Sub
    Public Sub setEntityProofs(ent As Entity, bullet As Boolean, fire As Boolean, explosion As Boolean, collision As Boolean, melee As Boolean, p6 As Boolean, p7 As Boolean, drown As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_PROOFS, ent, bullet, fire, explosion, collision, melee, p6, p7, drown)
    End Sub
    Public Sub setCollision(ent As Entity, toggle As Boolean, keepPhysics As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_COLLISION, ent, toggle, keepPhysics)
    End Sub
    Public Sub setEntRecordsCollision(ent As Entity, toggle As Boolean)
        Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, ent, toggle)
    End Sub
    Public Function entHitAnything(ent As Entity) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, ent)
    End Function
    Public Sub attachEntToEnt(ent1 As Entity, ent2 As Entity, boneIndex As Integer, vertexIndex As Integer, pos As Vector3, rot As Vector3, p9 As Boolean, softPinning As Boolean, collision As Boolean, pedFlag As Boolean, fixedRot As Boolean)
        ' The native's order differs from the parameters: vertexIndex goes after pedFlag and
        ' before fixedRot.
        Native.Function.Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent1, ent2, boneIndex, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, p9, softPinning, collision, pedFlag, vertexIndex, fixedRot)
    End Sub
    Public Sub attachEntToEntPhysically(ent1 As Entity, ent2 As Entity, bone1 As Integer, bone2 As Integer, pos1 As Vector3, pos2 As Vector3, rot As Vector3, fixedRot As Boolean, breakForce As Double, p15 As Boolean, collision As Boolean, teleport As Boolean, p18 As Integer)
        ' breakForce goes in before fixedRot, which differs from the parameter order.
        Native.Function.Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, ent1, ent2, bone1, bone2, pos1.X, pos1.Y, pos1.Z, pos2.X, pos2.Y, pos2.Z, rot.X, rot.Y, rot.Z, CSng(breakForce), fixedRot, p15, collision, teleport, p18)
    End Sub

    '--- world and geometry
    ''' <summary>A decal facing up at pos; tail: timeout, alpha and the colour (0..1).</summary>
    Public Sub addDecal(pos As Vector3, type As TDecalTypes, width As Double, height As Double, timeout As Double, alpha As Double, r As Double, g As Double, b As Double)
        ' Projection (0,0,-1) points straight down and the side vector is +Y; in the native's
        ' order colour comes before alpha, then timeout.
        Native.Function.Call(Hash.ADD_DECAL, CInt(type), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F, CSng(width), CSng(height), CSng(r), CSng(g), CSng(b), CSng(alpha), CSng(timeout), False, False, False)
    End Sub
    Public Sub addExplosion(pos As Vector3, type As TExplosionType, damageScale As Double, cameraShake As Double, audible As Boolean, invisible As Boolean, owner As Entity)
        ' With an existing owner the explosion is attributed to it; Nothing or a deleted owner
        ' gives an unowned explosion.
        If Exists(owner) Then
            Native.Function.Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), audible, invisible, CSng(cameraShake))
        Else
            Native.Function.Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(type), CSng(damageScale), audible, invisible, CSng(cameraShake))
        End If
    End Sub
    ''' <summary>The ground below pos; pos itself when no ground is found.</summary>
    Public Function getGroundPos(pos As Vector3) As Vector3
        Dim z As New OutputArgument()
        ' Vector3 is a structure, so changing pos.Z alters only this copy; without ground the
        ' input comes back unchanged.
        If Native.Function.Call(Of Boolean)(Hash.GET_GROUND_Z_FOR_3D_COORD, pos.X, pos.Y, pos.Z, z, False) Then pos.Z = z.GetResult(Of Single)()
        Return pos
    End Function
    ''' <summary>The water surface at pos, or -1000 when there is no water.</summary>
    Public Function getWaterHeight(pos As Vector3) As Double
        Dim h As New OutputArgument()
        If Native.Function.Call(Of Boolean)(Hash.GET_WATER_HEIGHT, pos.X, pos.Y, pos.Z, h) Then Return h.GetResult(Of Single)()
        ' Callers tell "no water" by this -1000 value.
        Return -1000
    End Function
    ''' <summary>Force coefficient: 1 for a ped, otherwise by size (vehicles count double), at least 0.25.</summary>
    Public Function getMassCoef(ent As Entity) As Double
        If isPed(ent) Then Return 1
        ' Half the diagonal of the model box: dimensions (2, 4, 1.5) give about 2.36, a vehicle of
        ' that size 4.72, and a 0.3 m prop 0.15, raised to 0.25.
        Dim c As Double = ent.Model.GetDimensions().Length() / 2
        If isVehicle(ent) Then c *= 2
        Return System.Math.Max(0.25, c)
    End Function
    ''' <summary>A point offset by (x, y) from the player, where hidden carrier entities are created.</summary>
    Public Function getCreationPos(x As Double, y As Double) As Vector3
        Dim p As Vector3 = Game.Player.Character.Position
        ' Only X and Y move; Z is the player's own height.
        Return New Vector3(CSng(p.X + x), CSng(p.Y + y), p.Z)
    End Function
    Public Function getEntityBoneIndexByName(ent As Entity, bone As String) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_ENTITY_BONE_INDEX_BY_NAME, ent, bone)
    End Function
    ''' <summary>World position of the named bone, Vector3.Zero when the entity has no such bone.</summary>
    Public Function getEntityBoneCoord(ent As Entity, bone As String) As Vector3
        Dim i As Integer = getEntityBoneIndexByName(ent, bone)
        ' The name lookup gives -1 when the bone is missing, and the zero vector is returned for
        ' it.
        If i = -1 Then Return Vector3.Zero
        Return Native.Function.Call(Of Vector3)(Hash.GET_WORLD_POSITION_OF_ENTITY_BONE, ent, i)
    End Function
    Public Function getPedBoneIndex(ped As Ped, boneTag As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneTag)
    End Function
    ' Degrees; heading 0 = north (+Y), increasing counter-clockwise; rotation X = pitch, Z = yaw.
    Public Function RotationToDirection(rot As Vector3) As Vector3
        ' rot.Z is yaw and rot.X pitch; Y (roll) has no effect on the result.
        Dim z As Double = rot.Z * System.Math.PI / 180, x As Double = rot.X * System.Math.PI / 180
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        ' The result has unit length (c squared plus sin squared of pitch is 1); yaw 90, pitch 0
        ' gives (-1, 0, 0), pitch 90 gives (0, 0, 1).
        Return New Vector3(CSng(-System.Math.Sin(z) * c), CSng(System.Math.Cos(z) * c), CSng(System.Math.Sin(x)))
    End Function
    Public Function HeadingToDirection(heading As Double) As Vector3
        ' Heading 0 gives (0, 1, 0).
        Return RotationToDirection(New Vector3(0, 0, CSng(heading)))
    End Function
    Public Function directionToHeading(dir As Vector3) As Double
        ' Inverse of HeadingToDirection: (-1, 0, 0) gives 90; (1, 0, 0) gives -90, which the next
        ' line turns into 270.
        Dim h As Double = System.Math.Atan2(-dir.X, dir.Y) * 180 / System.Math.PI
        Return If(h < 0, h + 360, h)
    End Function
    Public Function directionToRotation(dir As Vector3, roll As Double) As Vector3
        ' Pitch is the elevation over the horizontal length, so (0, 1, 1) gives 45; only the
        ' direction matters, not its length.
        Dim pitch As Double = System.Math.Atan2(dir.Z, System.Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)) * 180 / System.Math.PI
        ' Yaw here stays in -180..180, unlike directionToHeading; (1, 0, 0) gives -90. roll goes
        ' in as Y.
        Return New Vector3(CSng(pitch), CSng(roll), CSng(System.Math.Atan2(-dir.X, dir.Y) * 180 / System.Math.PI))
    End Function
    Public Sub setPedDesiredHeading(ped As Ped, heading As Double)
        Native.Function.Call(Hash.SET_PED_DESIRED_HEADING, ped, CSng(heading))
    End Sub
    Public Sub taskVehTempAction(driver As Ped, veh As Vehicle, action As vehTempAction, ms As Integer)
        ' The enum becomes 0 or 1 and ms is the action's length.
        Native.Function.Call(Hash.TASK_VEHICLE_TEMP_ACTION, driver, veh, CInt(action), ms)
    End Sub

    '--- outfit and weapons
    ''' <summary>Keeps every weapon the ped has, with its ammo, under key (a model hash).</summary>
    Public Sub saveUserWeapons(ped As Ped, key As Integer)
        Dim list As New Dictionary(Of Integer, Integer)
        ' Enum.GetValues lists every WeaponHash member, including those sharing a value.
        For Each w In [Enum].GetValues(GetType(WeaponHash))
            ' Keeps the low 32 bits as a signed value so CInt cannot overflow: 3000000000 becomes
            ' -1294967296.
            Dim h As Integer = CInt(Convert.ToInt64(w) << 32 >> 32)
            ' ContainsKey skips repeated values from aliased members, so each weapon is saved
            ' once.
            If Not list.ContainsKey(h) AndAlso Native.Function.Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, ped, h, False) Then
                list.Add(h, Native.Function.Call(Of Integer)(Hash.GET_AMMO_IN_PED_WEAPON, ped, h))
            End If
        Next
        ' A later save under the same key replaces the earlier one.
        savedWeapons(key) = list
    End Sub
    ''' <summary>Gives the ped exactly the weapons saved under key, when there are any.</summary>
    Public Sub restorePedWeapons(ped As Ped, key As Integer)
        Dim list As Dictionary(Of Integer, Integer) = Nothing
        ' With nothing saved under key, the ped keeps its current weapons untouched.
        If Not savedWeapons.TryGetValue(key, list) Then Exit Sub
        ' Everything is removed first, so the ped ends with exactly the saved set and ammo.
        Native.Function.Call(Hash.REMOVE_ALL_PED_WEAPONS, ped, True)
        For Each w In list
            Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, ped, w.Key, w.Value, False, False)
        Next
    End Sub
    Public Sub clearPedProps(ped As Ped)
        Native.Function.Call(Hash.CLEAR_ALL_PED_PROPS, ped)
    End Sub
    Public Function getPedCompVar(ped As Ped, comp As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, ped, comp)
    End Function
    Public Function getPedTexVar(ped As Ped, comp As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, ped, comp)
    End Function
    Public Function getPedPropVar(ped As Ped, slot As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_INDEX, ped, slot)
    End Function
    Public Function getPedPropTexVar(ped As Ped, slot As Integer) As Integer
        Return Native.Function.Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, ped, slot)
    End Function
    ''' <summary>A negative drawable (an empty prop slot's value) is not a component and is skipped.</summary>
    Public Sub setPedCompVar(ped As Ped, comp As Integer, var As Integer, tex As Integer, palette As Integer)
        If var >= 0 Then Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, ped, comp, var, tex, palette)
    End Sub
    ''' <summary>Drawable -1 clears the slot.</summary>
    Public Sub setPedPropVar(ped As Ped, slot As Integer, var As Integer, tex As Integer, attach As Boolean)
        Native.Function.Call(Hash.SET_PED_PROP_INDEX, ped, slot, var, tex, attach)
    End Sub

    '--- target search, drawing
    ''' <summary>Refreshes the cache of up to max entities within range of ped, nearest first.</summary>
    Public Sub reloadEntitiesAround(ped As Ped, range As Double, aliveOnly As Boolean, onScreenOnly As Boolean, max As Integer)
        If Not Exists(ped) Then Exit Sub
        Dim list As New List(Of Entity)
        For Each e As Entity In World.GetNearbyEntities(ped.Position, CSng(range))
            ' The ped itself is left out by handle; aliveOnly and onScreenOnly each filter only
            ' when set.
            If Exists(e) AndAlso e.Handle <> ped.Handle AndAlso Not (aliveOnly AndAlso e.IsDead) AndAlso Not (onScreenOnly AndAlso Not e.IsOnScreen) Then list.Add(e)
        Next
        Dim pos As Vector3 = ped.Position
        ' Distances are measured from one position read once, so the order is stable through the
        ' sort.
        list.Sort(Function(a, b) a.Position.DistanceTo(pos).CompareTo(b.Position.DistanceTo(pos)))
        ' Keeps the max nearest; max 0 leaves an empty cache.
        If list.Count > max Then list.RemoveRange(max, list.Count - max)
        ' The cache is replaced only after the new list is complete; when the ped is missing the
        ' old cache and range stay.
        entityCache = list
        entityCacheRange = range
    End Sub
    ''' <summary>
    ''' Fallback target search over the reloadEntitiesAround cache: the entity nearest to the camera's
    ''' line, at most maxOffLine from it and within the cache range ahead. src (the player when Nothing),
    ''' its vehicle and the handles in ignore are skipped. hitPos gets the entity's position and
    ''' linePos the nearest point of the line.
    ''' </summary>
    Public Function getTargetedEntity(src As Entity, maxOffLine As Double, peds As Boolean, vehicles As Boolean, props As Boolean, ignore As List(Of Integer), onScreenOnly As Boolean, ByRef hitPos As Vector3, ByRef linePos As Vector3, aliveOnly As Boolean) As Entity
        ' Nothing means the player's own character.
        If src Is Nothing Then src = Game.Player.Character
        Dim srcVeh As Entity = Nothing
        ' srcVeh stays Nothing on foot, and Exists(Nothing) is False, so the vehicle skip below
        ' does not apply then.
        If isPed(src) Then srcVeh = CType(src, Ped).CurrentVehicle
        Dim camPos As Vector3 = GameplayCamera.Position, dir As Vector3 = GameplayCamera.Direction
        ' Starting bestOff at maxOffLine admits only entities within that distance of the line.
        Dim best As Entity = Nothing, bestOff As Double = maxOffLine
        For Each e As Entity In entityCache
            If Not Exists(e) OrElse e.Handle = src.Handle OrElse (Exists(srcVeh) AndAlso e.Handle = srcVeh.Handle) Then Continue For
            If ignore IsNot Nothing AndAlso ignore.Contains(e.Handle) Then Continue For
            ' Anything neither a ped nor a vehicle counts as a prop.
            If Not If(isPed(e), peds, If(isVehicle(e), vehicles, props)) Then Continue For
            If (onScreenOnly AndAlso Not e.IsOnScreen) OrElse (aliveOnly AndAlso e.IsDead) Then Continue For
            Dim d As Vector3 = e.Position - camPos
            ' Dot product with the camera's unit direction: how far ahead of the camera the entity
            ' lies along the line.
            Dim t As Double = d.X * dir.X + d.Y * dir.Y + d.Z * dir.Z
            ' The limit adds the camera-to-source distance, so with range 50 and a camera 4 m
            ' behind the source, entities up to 54 m ahead qualify.
            If t < 0 OrElse t > entityCacheRange + camPos.DistanceTo(src.Position) Then Continue For
            Dim onLine As Vector3 = camPos + dir * CSng(t)
            ' Perpendicular distance from the line: an entity 10 m ahead and 1 m to the side gives
            ' 1.
            Dim off As Double = e.Position.DistanceTo(onLine)
            ' With <= a tie goes to the later entry, which in the nearest-first cache is the one
            ' farther from the ped.
            If off <= bestOff Then
                best = e
                bestOff = off
                ' hitPos and linePos are written only for a match; with none they keep the
                ' caller's values and the result is Nothing.
                hitPos = e.Position
                linePos = onLine
            End If
        Next
        Return best
    End Function
    ''' <summary>Draws a marker of the given size just above the entity.</summary>
    Public Sub drawTargetIndicatorV2(ent As Entity, size As Double, marker As MarkerType, r As Integer, g As Integer, b As Integer, a As Integer)
        If Not Exists(ent) Then Exit Sub
        Dim p As Vector3 = ent.Position
        ' Raised by half the model's height plus size: height 2 and size 0.5 put the marker 1.5
        ' above the position.
        Dim z As Single = CSng(p.Z + ent.Model.GetDimensions().Z / 2 + size)
        Native.Function.Call(Hash.DRAW_MARKER, CInt(marker), p.X, p.Y, z, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, CSng(size), CSng(size), CSng(size), r, g, b, a, False, True, 2, True, 0, 0, False)
    End Sub
    ''' <summary>
    ''' Draws the texture file centred at pos, pos and size being fractions of a 1280x720 screen. With
    ''' sizeFix the height in pixels equals the width (a square texture). drawnSize gets the pixel size.
    ''' </summary>
    Public Sub drawTextureAuxSpinSizeFix(file As String, pos As Vector2, size As Vector2, rotation As Double, col As Color, index As Integer, level As Integer, time As Integer, sizeFix As Integer, ByRef drawnSize As Vector2)
        ' Fractions scale to pixels: size.X 0.05 gives 64 px wide, and with sizeFix also 64 px
        ' high.
        Dim w As Single = size.X * 1280, h As Single = If(sizeFix <> 0, w, size.Y * 720)
        drawnSize = New Vector2(w, h)
        ' Top-left is the centre minus half the size: pos (0.5, 0.5) with 64x64 gives (608, 328).
        UI.DrawTexture(file, index, level, time, New Point(CInt(pos.X * 1280 - w / 2), CInt(pos.Y * 720 - h / 2)), New Size(CInt(w), CInt(h)), CSng(rotation), col)
    End Sub

    '--- input
    Public Sub toggleControl(c As controls, enable As Boolean)
        If enable Then
            ' Pad 0 is used for both enabling and disabling.
            Native.Function.Call(Hash.ENABLE_CONTROL_ACTION, 0, CInt(c), True)
        Else
            ' Disabling lasts only for the current frame, so a control stays off only while this
            ' is called every tick.
            Native.Function.Call(Hash.DISABLE_CONTROL_ACTION, 0, CInt(c), True)
        End If
    End Sub
    ''' <summary>The controls the menu reads for up, down and select (keyboard and controller).</summary>
    Public Sub toggleMenuControl(enable As Boolean)
        ' The same four controls are switched together so they are on or off as one.
        For Each c In {controls.INPUT_CELLPHONE_UP, controls.INPUT_CELLPHONE_DOWN, controls.INPUT_WEAPON_WHEEL_NEXT, controls.INPUT_ENTER}
            toggleControl(c, enable)
        Next
    End Sub
    Public Function isButtonPressed(c As controls) As Boolean
        ' Also checking the disabled state lets a control switched off by toggleControl still be
        ' read as pressed.
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, 0, CInt(c)) OrElse Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c))
    End Function
    Public Function isButtonJustPressed(c As controls) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, 0, CInt(c)) OrElse Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function
    Public Function usingController() As Boolean
        ' True when the most recent input was not keyboard and mouse.
        Return Not Native.Function.Call(Of Boolean)(Hash.IS_USING_KEYBOARD_AND_MOUSE, 2)
    End Function
    Public Function _iskeyPressed(k As Keys) As Boolean
        Return Game.IsKeyPressed(k)
    End Function
    ''' <summary>This frame's look up/down change: in pixels of a 720-high screen, or the raw -1..1 value.</summary>
    Public Function getMouseChange_Y(inPixels As Boolean) As Double
        ' The disabled reading still works while look controls are turned off; 0.01 becomes 7.2
        ' pixels.
        Dim v As Double = Native.Function.Call(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, 2)
        Return If(inPixels, v * 720, v)
    End Function

    '--- lifecycle, misc
    Public Function isGameReady() As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_PLAYER_PLAYING, Game.Player)
    End Function
    ''' <summary>Drops cached entities that are gone and per-ped anim times older than 10 s.</summary>
    Public Sub helper_tick()
        ' Only deleted entities go; order and the stored range are unchanged.
        entityCache.RemoveAll(Function(e) Not Exists(e))
        ' Iterates over a copy of the keys because entries are removed inside the loop.
        For Each k As Integer In New List(Of Integer)(lastAnimPlayByHandle.Keys)
            ' After removal timeSinceLastAnimPlay for that ped returns a huge value instead of
            ' about 10 s.
            If Now.Subtract(lastAnimPlayByHandle(k)).TotalMilliseconds > 10000 Then lastAnimPlayByHandle.Remove(k)
        Next
    End Sub
    ''' <summary>Writes msg to the log file beside the ini (".\Scripts\", or fileName), and/or on screen for ms.</summary>
    Public Sub logMsg(msg As String, withTime As Boolean, onScreen As Boolean, append As Boolean, fileName As String, ms As Integer)
        ' The timestamp has a fixed width and is separated from the message by a space.
        If withTime Then msg = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg
        ' ms of 0 or less shows the subtitle for 2500 ms.
        If onScreen Then UI.ShowSubtitle(msg, If(ms > 0, ms, 2500))
        ' In Visual Basic a Nothing string equals "", so both Nothing and "" use the default log
        ' name.
        If fileName = "" Then fileName = ".\Scripts\" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".log"
        ' Each call opens and closes the file; without append the file keeps only this message.
        If append Then
            System.IO.File.AppendAllText(fileName, msg & Environment.NewLine)
        Else
            System.IO.File.WriteAllText(fileName, msg & Environment.NewLine)
        End If
    End Sub
    Public Sub resetTimeOut()
        ' Only one timer exists, so every caller of resetTimeOut restarts it for all timedOut
        ' checks.
        timeOutStart = Now
    End Sub
    Public Function timedOut(ms As Integer) As Boolean
        ' The comparison is strict: after resetTimeOut, timedOut(500) stays False until more than
        ' 500 ms have passed.
        Return Now.Subtract(timeOutStart).TotalMilliseconds > ms
    End Function
    Public Function getHashKey(s As String) As Integer
        ' Gives the game's Integer hash of s, the same kind of value that keys savedWeapons.
        Return Native.Function.Call(Of Integer)(Hash.GET_HASH_KEY, s)
    End Function
End Module
