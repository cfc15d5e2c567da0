' Stand-in for the game and its script hook: the natives it models. Every other native returns the default.
Imports System.Drawing
Imports GTA.Math
Imports GTA.Native

Namespace Hook

    Friend NotInheritable Class Natives
        Private Shared nextAsset As String = "core"
        Private Shared lastTriggered As Effect
        Private Shared textFont As Integer, textColour As Integer = Color.White.ToArgb(), textScale As Single = 1, textCentre As Boolean, textBuffer As String = ""

        Private Shared Function Arg(a As InputArgument(), i As Integer) As Object
            If a Is Nothing OrElse i >= a.Length OrElse a(i) Is Nothing Then Return Nothing
            Return a(i).Value
        End Function

        Private Shared Function Int(a As InputArgument(), i As Integer) As Integer
            Dim v = Arg(a, i)
            If TypeOf v Is GTA.Entity Then Return DirectCast(v, GTA.Entity).Handle
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is IConvertible AndAlso Not TypeOf v Is String Then Return CInt(Convert.ToDouble(v))
            Return 0
        End Function

        Private Shared Function Flt(a As InputArgument(), i As Integer) As Single
            Dim v = Arg(a, i)
            Return If(TypeOf v Is IConvertible AndAlso Not TypeOf v Is String, Convert.ToSingle(v), 0)
        End Function

        Private Shared Function Bool(a As InputArgument(), i As Integer) As Boolean
            Return Flt(a, i) <> 0
        End Function

        Private Shared Function Str(a As InputArgument(), i As Integer) As String
            Return If(TryCast(Arg(a, i), String), "")
        End Function

        Private Shared Function Ent(a As InputArgument(), i As Integer) As EntityData
            If TypeOf Arg(a, i) Is GTA.Player Then Return W.Player
            Return W.Data(Int(a, i))
        End Function

        Private Shared Function Vec(a As InputArgument(), i As Integer) As Vector3
            Return New Vector3(Flt(a, i), Flt(a, i + 1), Flt(a, i + 2))
        End Function

        Private Shared Function Out(a As InputArgument(), i As Integer, value As Object) As Boolean
            Dim o = If(a IsNot Nothing AndAlso i < a.Length, TryCast(a(i), OutputArgument), Nothing)
            If o IsNot Nothing Then o.Result = value
            Return True
        End Function

        Private Shared ReadOnly Property W As WorldState
            Get
                Return WorldState.Current
            End Get
        End Property

        Private Shared Function Looped(handle As Integer) As Effect
            Return If(W.LoopedEffects.Find(Function(e) e.Handle = handle), New Effect())
        End Function

        Private Shared Function FindAnim(d As EntityData, dict As String, name As String) As Anim
            Return d.Anims.Find(Function(x) x.Dict = dict AndAlso x.Name = name)
        End Function

        Private Shared Function StartFx(a As InputArgument(), looped As Boolean, boneArg As Integer) As Effect
            Dim bone = If(boneArg < 0, 0, Int(a, boneArg))
            Dim e = W.StartEffect(looped, Str(a, 0), nextAsset, Ent(a, 1), bone, Vec(a, 2), Vec(a, 5), Flt(a, If(boneArg < 0, 8, 9)))
            If Not looped AndAlso e IsNot Nothing Then lastTriggered = e
            Return e
        End Function

        Private Shared Function Col(r As Integer, g As Integer, b As Integer, alpha As Integer) As Color
            Return Color.FromArgb(Clamp(alpha), Clamp(r), Clamp(g), Clamp(b))
        End Function

        Private Shared Function Clamp(v As Integer) As Integer
            Return System.Math.Max(0, System.Math.Min(255, v))
        End Function

        ''' <summary>Runs a native; the result is an EntityData, Vector3, Boolean, Integer, Single or Nothing.</summary>
        Public Shared Function Run(hash As Hash, a As InputArgument()) As Object
            Dim d As EntityData, anim As Anim
            Select Case hash.Name
                ' Animations
                Case "TASK_PLAY_ANIM"
                    d = Ent(a, 0)
                    If Not d.Exists Then Return Nothing
                    anim = FindAnim(d, Str(a, 1), Str(a, 2))
                    If anim Is Nothing Then anim = New Anim With {.Dict = Str(a, 1), .Name = Str(a, 2)} : d.Anims.Add(anim)
                    anim.Time = 0 : anim.Speed = 1 : anim.Flags = Int(a, 6)
                Case "IS_ENTITY_PLAYING_ANIM" : Return FindAnim(Ent(a, 0), Str(a, 1), Str(a, 2)) IsNot Nothing
                Case "GET_ENTITY_ANIM_CURRENT_TIME"
                    anim = FindAnim(Ent(a, 0), Str(a, 1), Str(a, 2))
                    Return If(anim Is Nothing, 0, anim.Time)
                Case "SET_ENTITY_ANIM_CURRENT_TIME"
                    anim = FindAnim(Ent(a, 0), Str(a, 1), Str(a, 2))
                    If anim IsNot Nothing Then anim.Time = System.Math.Max(0, System.Math.Min(1, Flt(a, 3)))
                Case "SET_ENTITY_ANIM_SPEED"
                    anim = FindAnim(Ent(a, 0), Str(a, 1), Str(a, 2))
                    If anim IsNot Nothing Then anim.Speed = Flt(a, 3)
                Case "STOP_ANIM_TASK"
                    d = Ent(a, 0)
                    d.Anims.Remove(FindAnim(d, Str(a, 1), Str(a, 2)))
                ' Particle effects
                Case "USE_PARTICLE_FX_ASSET" : nextAsset = Str(a, 0)
                Case "START_PARTICLE_FX_LOOPED_ON_PED_BONE", "START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE" : Return If(StartFx(a, True, 8)?.Handle, -1)
                Case "START_PARTICLE_FX_LOOPED_ON_ENTITY" : Return If(StartFx(a, True, -1)?.Handle, -1)
                Case "START_PARTICLE_FX_NON_LOOPED_ON_ENTITY" : Return StartFx(a, False, -1) IsNot Nothing
                Case "START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE" : Return StartFx(a, False, 8) IsNot Nothing
                Case "SET_PARTICLE_FX_LOOPED_ALPHA" : Looped(Int(a, 0)).Alpha = Flt(a, 1)
                Case "SET_PARTICLE_FX_LOOPED_COLOUR" : Looped(Int(a, 0)).Colour = Vec(a, 1)
                Case "SET_PARTICLE_FX_LOOPED_SCALE" : Looped(Int(a, 0)).Scale = Flt(a, 1)
                Case "SET_PARTICLE_FX_LOOPED_OFFSETS"
                    Dim e = Looped(Int(a, 0))
                    e.Offset = Vec(a, 1) : e.Rotation = Vec(a, 4)
                ' Alpha and colour change the effect triggered last, whereas the game applies
                ' these settings to the next non-looped effect started.
                Case "SET_PARTICLE_FX_NON_LOOPED_ALPHA" : If lastTriggered IsNot Nothing Then lastTriggered.Alpha = Flt(a, 0)
                Case "SET_PARTICLE_FX_NON_LOOPED_COLOUR" : If lastTriggered IsNot Nothing Then lastTriggered.Colour = Vec(a, 0)
                Case "STOP_PARTICLE_FX_LOOPED" : Looped(Int(a, 0)).Stopped = True
                ' Sounds
                Case "PLAY_SOUND_FROM_ENTITY" : W.PlaySound(Str(a, 1), Str(a, 3), Int(a, 2))
                Case "PLAY_PAIN" : W.PlaySound("PAIN_" & Int(a, 1), "", Int(a, 0))
                Case "PLAY_PED_AMBIENT_SPEECH_NATIVE" : W.PlaySound(Str(a, 1), Str(a, 2), Int(a, 0))
                ' Entities
                Case "DOES_ENTITY_EXIST" : Return Ent(a, 0).Exists
                Case "IS_ENTITY_A_PED", "IS_ENTITY_A_VEHICLE", "IS_ENTITY_AN_OBJECT"
                    d = Ent(a, 0)
                    Return d.Exists AndAlso d.Kind = If(hash.Name = "IS_ENTITY_A_PED", EntityKind.Ped, If(hash.Name = "IS_ENTITY_A_VEHICLE", EntityKind.Vehicle, EntityKind.Prop))
                ' Damage, ragdoll, proofs, collision, attachment
                Case "APPLY_DAMAGE_TO_PED" : W.Damage(Ent(a, 0), Int(a, 1), "script", 24818)
                Case "GET_PED_LAST_DAMAGE_BONE"
                    d = Ent(a, 0)
                    Return d.LastDamageBone <> 0 AndAlso Out(a, 1, d.LastDamageBone)
                Case "CLEAR_PED_LAST_DAMAGE_BONE" : Ent(a, 0).LastDamageBone = 0
                Case "GET_PED_LAST_WEAPON_IMPACT_COORD"
                    d = Ent(a, 0)
                    Return d.HasImpact AndAlso Out(a, 1, d.Impact)
                Case "SET_PED_TO_RAGDOLL"
                    d = Ent(a, 0)
                    If d.Exists AndAlso d.CanRagdoll Then d.Ragdoll = True : d.RagdollUntil = If(Int(a, 1) < 0, Date.MaxValue, Date.Now.AddMilliseconds(Int(a, 1)))
                Case "SET_PED_CAN_RAGDOLL"
                    d = Ent(a, 0)
                    d.CanRagdoll = Bool(a, 1)
                    If Not d.CanRagdoll Then d.Ragdoll = False
                Case "SET_ENTITY_PROOFS"
                    d = Ent(a, 0)
                    d.BulletProof = Bool(a, 1) : d.FireProof = Bool(a, 2) : d.ExplosionProof = Bool(a, 3)
                    d.CollisionProof = Bool(a, 4) : d.MeleeProof = Bool(a, 5) : d.DrownProof = Bool(a, 8)
                Case "SET_ENTITY_COLLISION" : Ent(a, 0).Collision = Bool(a, 1)
                Case "SET_ENTITY_NO_COLLISION_ENTITY" : Ent(a, 0).NoCollisionWith.Add(Int(a, 1))
                Case "SET_ENTITY_RECORDS_COLLISIONS"
                    d = Ent(a, 0)
                    d.RecordsCollisions = Bool(a, 1)
                    d.Collided = False
                Case "HAS_ENTITY_COLLIDED_WITH_ANYTHING" : Return Ent(a, 0).Collided
                Case "ATTACH_ENTITY_TO_ENTITY" : W.Attach(Ent(a, 0), Ent(a, 1), Int(a, 2), Vec(a, 3), Vec(a, 6))
                Case "ATTACH_ENTITY_TO_ENTITY_PHYSICALLY" : W.Attach(Ent(a, 0), Ent(a, 1), Int(a, 3), Vec(a, 4) + Vec(a, 7), Vec(a, 10))
                Case "SET_ENTITY_ALPHA" : Ent(a, 0).Alpha = Int(a, 1)
                Case "RESET_ENTITY_ALPHA" : Ent(a, 0).Alpha = 255
                Case "SET_ENTITY_MAX_SPEED" : Ent(a, 0).MaxSpeed = Flt(a, 1)
                Case "START_ENTITY_FIRE" : W.SetOnFire(Ent(a, 0), True)
                Case "STOP_ENTITY_FIRE" : W.SetOnFire(Ent(a, 0), False)
                Case "GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS" : Return Ent(a, 0).ToLocal(Vec(a, 1))
                ' Peds
                Case "SET_PED_DESIRED_HEADING"
                    d = Ent(a, 0)
                    d.Rotation = New Vector3(d.Rotation.X, d.Rotation.Y, Flt(a, 1))
                Case "GET_PED_DRAWABLE_VARIATION", "GET_PED_TEXTURE_VARIATION"
                    d = Ent(a, 0)
                    Dim c = Int(a, 1)
                    If Not d.Exists OrElse c < 0 OrElse c > 11 Then Return -1
                    Return If(hash.Name = "GET_PED_DRAWABLE_VARIATION", d.Drawable(c), d.Texture(c))
                Case "GET_PED_PROP_INDEX", "GET_PED_PROP_TEXTURE_INDEX"
                    d = Ent(a, 0)
                    Dim s = Int(a, 1)
                    If Not d.Exists OrElse s < 0 OrElse s > 9 OrElse d.PropIndex(s) < 0 Then Return -1
                    Return If(hash.Name = "GET_PED_PROP_INDEX", d.PropIndex(s), d.PropTexture(s))
                Case "SET_PED_COMPONENT_VARIATION"
                    d = Ent(a, 0)
                    Dim c = Int(a, 1)
                    If d.Exists AndAlso c >= 0 AndAlso c <= 11 AndAlso Int(a, 2) >= 0 Then d.Drawable(c) = Int(a, 2) : d.Texture(c) = System.Math.Max(0, Int(a, 3))
                Case "SET_PED_PROP_INDEX"
                    d = Ent(a, 0)
                    Dim s = Int(a, 1)
                    If d.Exists AndAlso s >= 0 AndAlso s <= 9 Then d.PropIndex(s) = System.Math.Max(-1, Int(a, 2)) : d.PropTexture(s) = System.Math.Max(0, Int(a, 3))
                Case "CLEAR_ALL_PED_PROPS"
                    d = Ent(a, 0)
                    If d.Exists Then
                        For i = 0 To 9 : d.PropIndex(i) = -1 : Next
                    End If
                Case "HAS_PED_GOT_WEAPON" : Return Int(a, 1) = WeaponHash.Unarmed OrElse Ent(a, 0).Weapons.ContainsKey(Int(a, 1))
                Case "GET_AMMO_IN_PED_WEAPON"
                    Dim ammo As Integer
                    Ent(a, 0).Weapons.TryGetValue(Int(a, 1), ammo)
                    Return ammo
                Case "GIVE_WEAPON_TO_PED" : W.GiveWeapon(Ent(a, 0), Int(a, 1), Int(a, 2), Bool(a, 4))
                Case "REMOVE_ALL_PED_WEAPONS" : If Ent(a, 0).Exists Then W.RemoveWeapons(Ent(a, 0))
                ' Returns the bone tag itself when the tag is known, whereas the game maps a tag
                ' to a separate bone index. GET_WORLD_POSITION_OF_ENTITY_BONE here takes that tag
                ' back as the index.
                Case "GET_PED_BONE_INDEX" : Return If(Models.PedBones.ContainsKey(Int(a, 1)), Int(a, 1), -1)
                ' Vehicles and seats
                Case "GET_PED_IN_VEHICLE_SEAT" : Return W.Occupant(Ent(a, 0), Int(a, 1))
                Case "SET_PED_INTO_VEHICLE" : W.SetIntoVehicle(Ent(a, 0), Ent(a, 1), Int(a, 2))
                Case "TASK_LEAVE_VEHICLE" : W.LeaveVehicle(Ent(a, 0))
                Case "MODIFY_VEHICLE_TOP_SPEED" : Ent(a, 0).TopSpeedModifier = Flt(a, 1)
                Case "SET_VEHICLE_DAMAGE"
                    d = Ent(a, 0)
                    If Not d.Exists Then Return Nothing
                    d.Dents.Add(Vec(a, 1))
                    W.Damage(d, CInt(Flt(a, 4) / 4), "impact", 0)
                ' World
                Case "ADD_DECAL" : Return W.AddDecal(Int(a, 0), Vec(a, 1), Flt(a, 10), Flt(a, 11))
                Case "ADD_EXPLOSION" : W.Explode(Vec(a, 0), Int(a, 3), Flt(a, 4), Flt(a, 7), 0, Bool(a, 6))
                Case "ADD_OWNED_EXPLOSION" : W.Explode(Vec(a, 1), Int(a, 4), Flt(a, 5), Flt(a, 8), Int(a, 0), Bool(a, 7))
                Case "START_FIRE" : Return W.StartFire(Vec(a, 0))
                Case "REMOVE_SCRIPT_FIRE" : W.RemoveFire(Int(a, 0))
                ' Always reports success with ground height 0, because this world is a flat plane.
                ' The game gives the terrain height below the point.
                Case "GET_GROUND_Z_FOR_3D_COORD" : Return Out(a, 3, 0.0F)
                ' The water surface is at height 0 wherever Water is on, unlike the game's varying
                ' water levels.
                Case "GET_WATER_HEIGHT" : Return W.Water AndAlso Out(a, 3, 0.0F)
                Case "TEST_PROBE_AGAINST_WATER"
                    Dim p1 = Vec(a, 0), p2 = Vec(a, 3)
                    If Not W.Water OrElse System.Math.Min(p1.Z, p2.Z) > 0 OrElse System.Math.Max(p1.Z, p2.Z) < 0 Then Return False
                    Dim t = If(p1.Z = p2.Z, 0, p1.Z / (p1.Z - p2.Z))
                    Return Out(a, 6, p1 + (p2 - p1) * t)
                Case "GET_ENTITY_BONE_INDEX_BY_NAME" : Return Ent(a, 0).BoneIndex(Str(a, 1))
                Case "GET_WORLD_POSITION_OF_ENTITY_BONE" : Return Ent(a, 0).BoneCoord(Int(a, 1))
                Case "GET_HASH_KEY" : Return Models.Joaat(Str(a, 0))
                ' Controls (group 0)
                Case "DISABLE_CONTROL_ACTION" : W.Disabled.Add(Int(a, 1))
                Case "ENABLE_CONTROL_ACTION" : W.Disabled.Remove(Int(a, 1))
                ' The control group argument at index 0 is never read here; only the control at
                ' index 1 decides the answer.
                Case "IS_CONTROL_PRESSED", "IS_DISABLED_CONTROL_PRESSED" : Return W.ControlPressed(Int(a, 1), hash.Name.StartsWith("IS_DISABLED"))
                Case "IS_CONTROL_JUST_PRESSED", "IS_DISABLED_CONTROL_JUST_PRESSED" : Return W.ControlJustPressed(Int(a, 1), hash.Name.StartsWith("IS_DISABLED"))
                Case "IS_CONTROL_JUST_RELEASED", "IS_DISABLED_CONTROL_JUST_RELEASED" : Return W.ControlJustReleased(Int(a, 1), hash.Name.StartsWith("IS_DISABLED"))
                Case "IS_USING_KEYBOARD_AND_MOUSE" : Return Not W.Controller
                ' Only control 2 gives a value, the mouse's Y change. The game returns a
                ' normalized value for any control.
                Case "GET_DISABLED_CONTROL_NORMAL" : Return If(Int(a, 1) = 2, W.MouseY, 0.0F)
                ' Player and screen
                Case "IS_PLAYER_PLAYING" : Return W.Player.Exists AndAlso Not W.Player.Dead
                Case "SET_PLAYER_MODEL" : W.SetPlayerModel(Int(a, 1))
                Case "DRAW_MARKER"
                    W.Drawing.Markers.Add(New Marker With {.Type = Int(a, 0), .Position = Vec(a, 1), .Scale = Vec(a, 10), .Colour = Col(Int(a, 13), Int(a, 14), Int(a, 15), Int(a, 16))})
                Case "DRAW_RECT"
                    W.Drawing.Rects.Add(New ScreenRect With {.X = Flt(a, 0), .Y = Flt(a, 1), .Width = Flt(a, 2), .Height = Flt(a, 3), .Colour = Col(Int(a, 4), Int(a, 5), Int(a, 6), Int(a, 7))})
                Case "SET_TEXT_FONT" : textFont = Int(a, 0)
                Case "SET_TEXT_SCALE" : textScale = Flt(a, 1)
                Case "SET_TEXT_COLOUR" : textColour = Col(Int(a, 0), Int(a, 1), Int(a, 2), Int(a, 3)).ToArgb()
                Case "SET_TEXT_CENTRE" : textCentre = Bool(a, 0)
                Case "BEGIN_TEXT_COMMAND_DISPLAY_TEXT", "BEGIN_TEXT_COMMAND_THEFEED_POST" : textBuffer = ""
                Case "ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME" : textBuffer &= Str(a, 0)
                Case "END_TEXT_COMMAND_DISPLAY_TEXT"
                    W.Drawing.Texts.Add(New ScreenText With {.Text = textBuffer, .X = Flt(a, 0), .Y = Flt(a, 1), .Scale = textScale, .Font = textFont, .Colour = Color.FromArgb(textColour), .Centered = textCentre})
                    textFont = 0 : textScale = 1 : textColour = Color.White.ToArgb() : textCentre = False : textBuffer = ""
                Case "END_TEXT_COMMAND_THEFEED_POST_TICKER"
                    W.Notify(textBuffer)
                    textBuffer = ""
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
