' Stand-in for the game and its script hook: the small world model behind the API (namespace Hook).
Imports System.Drawing
Imports GTA.Math

Namespace Hook

    ''' <summary>One entity's state. The script reaches it through GTA.Entity; tests read it directly.</summary>
    Public Class EntityData
        Public ReadOnly Handle As Integer
        Public ReadOnly Kind As EntityKind
        Public Model As ModelInfo
        ''' <summary>False once deleted (and for handles that never existed).</summary>
        Public Exists As Boolean
        Public Position, Rotation, Velocity As Vector3
        Public Health, MaxHealth As Integer
        Public Dead, Frozen, Invincible, OnFire As Boolean
        Public Visible As Boolean = True, Gravity As Boolean = True, Collision As Boolean = True
        Public Alpha As Integer = 255
        Public BulletProof, FireProof, ExplosionProof, CollisionProof, MeleeProof, DrownProof As Boolean
        ''' <summary>Parent handle (0 = not attached), the parent's bone index, offset and rotation.</summary>
        Public AttachedTo, AttachBone As Integer
        Public AttachOffset, AttachRotation As Vector3
        ''' <summary>A collision was recorded since the record was last reset (HAS_ENTITY_COLLIDED_WITH_ANYTHING).</summary>
        Public Collided As Boolean
        Public RecordsCollisions As Boolean = True
        Public ReadOnly NoCollisionWith As New HashSet(Of Integer)
        ''' <summary>Speed cap: 150 m/s, peds 40 m/s (SET_ENTITY_MAX_SPEED changes it).</summary>
        Public MaxSpeed As Single = 150
        Public ReadOnly Anims As New List(Of Anim)
        ' Peds
        ''' <summary>The vehicle the ped sits in (0 = none) and its seat (-1 = driver).</summary>
        Public InVehicle, Seat As Integer
        ''' <summary>Weapons owned (weapon hash -> ammo), the one in hand and its prop's handle.</summary>
        Public ReadOnly Weapons As New Dictionary(Of Integer, Integer)
        Public Weapon As Integer = GTA.Native.WeaponHash.Unarmed
        Public WeaponProp As Integer
        Public Drawable(11), Texture(11), PropIndex(9), PropTexture(9) As Integer
        Public CanRagdoll As Boolean = True, Ragdoll As Boolean
        Public RagdollUntil As Date
        Public TasksCleared, LookingAt, LastDamageBone As Integer
        Public BlockPermanentEvents, AlwaysKeepTask As Boolean
        ''' <summary>Fired in the last frame, and where that shot hit (when HasImpact).</summary>
        Public Shooting, HasImpact As Boolean
        Public Impact As Vector3
        Friend NextShot As Date, Burn As Single
        ' Vehicles
        Public EngineHealth, PetrolTankHealth, TopSpeedModifier As Single
        Public EngineRunning, LightsOn As Boolean, CanTiresBurst As Boolean = True
        Public PrimaryColor, SecondaryColor As Integer
        ''' <summary>SET_VEHICLE_DAMAGE points (vehicle space) and broken doors.</summary>
        Public ReadOnly Dents As New List(Of Vector3), BrokenDoors As New List(Of Integer)
        Friend Api As GTA.Entity

        Friend Sub New(handle As Integer, model As ModelInfo)
            Me.Handle = handle : Me.Model = model
            Kind = If(model Is Nothing, EntityKind.Prop, model.Kind)
            For i = 0 To 9 : PropIndex(i) = -1 : Next
        End Sub

        Public ReadOnly Property Radius As Single
            Get
                Return If(Model Is Nothing, 0, Model.Radius)
            End Get
        End Property

        ''' <summary>Height of the centre above the ground when resting.</summary>
        Public ReadOnly Property RestHeight As Single
            Get
                Return If(Model Is Nothing, 0, Model.Size.Z / 2)
            End Get
        End Property

        ''' <summary>The entity's right, front and up directions in the world: roll about Y, pitch about X, then yaw about Z (degrees).</summary>
        Public Function Axes() As Vector3()
            Dim r = Rotation * CSng(System.Math.PI / 180)
            Dim cy = CSng(System.Math.Cos(r.Y)), sy = CSng(System.Math.Sin(r.Y)), cx = CSng(System.Math.Cos(r.X)), sx = CSng(System.Math.Sin(r.X)), cz = CSng(System.Math.Cos(r.Z)), sz = CSng(System.Math.Sin(r.Z))
            Dim yaw = Function(x As Single, y As Single, z As Single) New Vector3(x * cz - y * sz, x * sz + y * cz, z)
            Return {yaw(cy, sx * sy, -cx * sy), yaw(0, cx, sx), yaw(sy, -sx * cy, cx * cy)}
        End Function

        Public Function ToWorldDirection(v As Vector3) As Vector3
            Dim a = Axes()
            Return a(0) * v.X + a(1) * v.Y + a(2) * v.Z
        End Function

        Public Function ToLocalDirection(v As Vector3) As Vector3
            Dim a = Axes()
            Return New Vector3(WorldState.Dot(v, a(0)), WorldState.Dot(v, a(1)), WorldState.Dot(v, a(2)))
        End Function

        Public Function ToWorld(offset As Vector3) As Vector3
            Return Position + ToWorldDirection(offset)
        End Function

        Public Function ToLocal(world As Vector3) As Vector3
            Return ToLocalDirection(world - Position)
        End Function

        ''' <summary>Ped bones are indexed by tag, other models by position in their bone list (+1); -1 = no such bone.</summary>
        Public Function BoneIndex(name As String) As Integer
            If Not Exists OrElse name Is Nothing Then Return -1
            Dim tag As Integer
            If Kind = EntityKind.Ped Then Return If(Models.PedBoneNames.TryGetValue(name, tag), tag, -1)
            Dim i = Model.Bones.FindIndex(Function(b) String.Equals(b.Key, name, StringComparison.OrdinalIgnoreCase))
            Return If(i < 0, -1, i + 1)
        End Function

        Friend Function BoneOffset(index As Integer) As Vector3?
            If index = 0 Then Return Vector3.Zero
            Dim v As Vector3
            If Kind = EntityKind.Ped Then Return If(Models.PedBones.TryGetValue(index, v), v, CType(Nothing, Vector3?))
            If Model IsNot Nothing AndAlso index > 0 AndAlso index <= Model.Bones.Count Then Return Model.Bones(index - 1).Value
            Return Nothing
        End Function

        ''' <summary>World position of a bone; Vector3.Zero for a bone the model lacks.</summary>
        Public Function BoneCoord(index As Integer) As Vector3
            Dim o = BoneOffset(index)
            Return If(Exists AndAlso o.HasValue, ToWorld(o.Value), Vector3.Zero)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1} #{2}", Kind.ToString().ToLowerInvariant(), Model, Handle)
        End Function
    End Class

    ''' <summary>An animation playing on an entity; Time runs 0..1 over WorldState.ClipMs, times Speed.</summary>
    Public Class Anim
        Public Dict, Name As String
        Public Time As Single, Speed As Single = 1
        ''' <summary>Bit 1 loops, bit 2 holds the last frame.</summary>
        Public Flags As Integer
    End Class

    ''' <summary>A particle effect. Looped ones have a handle; triggered ones have Handle 0.</summary>
    Public Class Effect
        Public Handle As Integer
        Public Fx, Asset As String
        Public Entity, Bone As Integer
        Public Offset, Rotation As Vector3
        Public Scale As Single, Alpha As Single = 1
        Public Colour As Vector3 = New Vector3(1, 1, 1)
        Public Stopped As Boolean
    End Class

    Public Class Fire
        Public Id As Integer
        Public Position As Vector3
        Public Removed As Boolean
        Public Started As Date
    End Class

    Public Class Explosion
        Public Position As Vector3
        Public Type As Integer
        Public DamageScale, CameraShake As Single
        Public Owner As Integer
        Public Invisible As Boolean
        Public Time As Date
    End Class

    Public Class Decal
        Public Type As Integer
        Public Position As Vector3
        Public Width, Height As Single
    End Class

    Public Class Sound
        Public Name, SoundSet As String
        Public Entity As Integer
        Public Time As Date
    End Class

    Public Class Subtitle
        Public Text As String
        Public Duration As Integer
        Public Shown As Date
    End Class

    Public Class ScreenText
        Public Text As String
        Public X, Y, Scale As Single
        Public Font As Integer
        Public Colour As Color
        Public Centered As Boolean
    End Class

    Public Class ScreenRect
        Public X, Y, Width, Height As Single
        Public Colour As Color
    End Class

    Public Class ScreenTexture
        Public File As String
        Public Position As Point
        Public Size As Size
        Public Rotation As Single
        Public Colour As Color
    End Class

    Public Class Marker
        Public Type As Integer
        Public Position, Scale As Vector3
        Public Colour As Color
    End Class

    Public Class Light
        Public Position As Vector3
        Public Colour As Color
        Public Range, Intensity As Single
    End Class

    ''' <summary>What was drawn during one frame.</summary>
    Public Class FrameDraws
        Public ReadOnly Texts As New List(Of ScreenText)
        Public ReadOnly Rects As New List(Of ScreenRect)
        Public ReadOnly Textures As New List(Of ScreenTexture)
        Public ReadOnly Markers As New List(Of Marker)
        Public ReadOnly Lights As New List(Of Light)
    End Class

    ''' <summary>The world: entities, effects, fires, screen, controls and camera. One instance is current.</summary>
    Public Class WorldState
        ' Handles and ids are never reused, even across resets (declared before Current, which uses them).
        Private Shared nextHandle As Integer = 1, nextFx As Integer = 1, nextId As Integer = 1
        Public Shared Property Current As New WorldState()
        ''' <summary>
        ''' Every animation is treated as a 2 second clip, whereas clips in the game each have their
        ''' own length.
        ''' </summary>
        Public Const ClipMs As Single = 2000

        Public ReadOnly Entities As New List(Of EntityData)
        Private ReadOnly byHandle As New Dictionary(Of Integer, EntityData)
        Public ReadOnly Player As EntityData
        Friend ReadOnly PlayerApi As New GTA.Player()
        Public WantedLevel As Integer
        Public Water, Controller, FadedOut As Boolean
        Public CameraDirection As Vector3 = New Vector3(0, 1, 0)

        Public ReadOnly LoopedEffects As New List(Of Effect)
        Public ReadOnly TriggeredEffects As New List(Of Effect)
        Public ReadOnly Fires As New List(Of Fire)
        Public ReadOnly Explosions As New List(Of Explosion)
        Public ReadOnly Decals As New List(Of Decal)
        Public ReadOnly Sounds As New List(Of Sound)
        Public ReadOnly Subtitles As New List(Of Subtitle)
        Public ReadOnly Notifications As New List(Of String)
        ''' <summary>"out 500", "in 200", ...</summary>
        Public ReadOnly Fades As New List(Of String)
        Public ReadOnly CameraShakes As New List(Of Single)
        ''' <summary>What the last frame in which a script ran drew.</summary>
        Public Drawn As New FrameDraws()
        Friend Drawing As New FrameDraws()
        Private lastScreenText As String = ""

        ''' <summary>Controls held by the host, and the ones scripts disabled for this frame.</summary>
        Public ReadOnly Held As New HashSet(Of Integer), Disabled As New HashSet(Of Integer)
        Private prevHeld As New HashSet(Of Integer), justPressed As New HashSet(Of Integer), justReleased As New HashSet(Of Integer)
        Public ReadOnly KeysHeld As New HashSet(Of System.Windows.Forms.Keys)
        ''' <summary>The mouse's Y change this frame (GET_DISABLED_CONTROL_NORMAL of control 2); PendingMouseY goes in next frame.</summary>
        Public MouseY, PendingMouseY As Single

        Public ReadOnly Output As New List(Of String)
        Public Echo As Boolean

        Public Sub New()
            Player = Create(Models.Get("player_zero"), New Vector3(0, 0, 0.9F))
            For i = 0 To 11 : Player.Drawable(i) = i Mod 4 : Next
            Player.PropIndex(0) = 2 : Player.PropTexture(0) = 1
        End Sub

        Public Sub Print(line As String)
            Output.Add(line)
            If Echo Then Console.WriteLine(line)
        End Sub

        ''' <summary>The entity of a handle, or a fresh stand-in with Exists = False.</summary>
        Public Function Data(handle As Integer) As EntityData
            Dim d As EntityData = Nothing
            Return If(byHandle.TryGetValue(handle, d), d, New EntityData(handle, Nothing))
        End Function

        Public Function Create(model As ModelInfo, pos As Vector3) As EntityData
            Dim d As New EntityData(nextHandle, model) With {.Exists = True, .Position = pos}
            nextHandle += 1
            d.MaxHealth = If(model.Kind = EntityKind.Ped, 200, 1000) : d.Health = d.MaxHealth
            If model.Kind = EntityKind.Ped Then d.MaxSpeed = 40
            d.EngineHealth = 1000 : d.PetrolTankHealth = 1000
            Select Case model.Kind
                Case EntityKind.Ped : d.Api = New GTA.Ped(d.Handle)
                Case EntityKind.Vehicle : d.Api = New GTA.Vehicle(d.Handle)
                Case Else : d.Api = New GTA.Prop(d.Handle)
            End Select
            Entities.Add(d) : byHandle(d.Handle) = d
            Print(String.Format("created {0} at {1}", d, pos))
            Return d
        End Function

        Public Sub Delete(d As EntityData)
            If Not d.Exists OrElse d Is Player Then Return
            For Each e In Entities.ToArray()
                If e.InVehicle = d.Handle Then LeaveVehicle(e)
                If e.AttachedTo = d.Handle Then Detach(e)
            Next
            If d.WeaponProp <> 0 Then Delete(Data(d.WeaponProp))
            For Each fx In LoopedEffects
                If fx.Entity = d.Handle Then fx.Stopped = True
            Next
            d.Exists = False : d.InVehicle = 0 : d.AttachedTo = 0
            Entities.Remove(d) : byHandle.Remove(d.Handle)
            Print("deleted " & d.ToString())
        End Sub

        Public Sub Attach(child As EntityData, parent As EntityData, bone As Integer, offset As Vector3, rotation As Vector3)
            If Not child.Exists OrElse Not parent.Exists OrElse child Is parent Then Return
            child.AttachedTo = parent.Handle : child.AttachBone = bone
            child.AttachOffset = offset : child.AttachRotation = rotation
            Place(child, 0)
        End Sub

        Public Sub Detach(d As EntityData)
            If d.AttachedTo = 0 Then Return
            d.Velocity = Data(d.AttachedTo).Velocity
            d.AttachedTo = 0
        End Sub

        ''' <summary>A force changes the velocity by force / mass (attached and frozen entities ignore it).</summary>
        Public Sub ApplyForce(d As EntityData, force As Vector3)
            If Not d.Exists OrElse d.Frozen OrElse d.AttachedTo <> 0 Then Return
            d.Velocity += force / d.Model.Mass
        End Sub

        Public Sub SetHealth(d As EntityData, value As Integer)
            If Not d.Exists Then Return
            d.Health = value
            If value <= 0 AndAlso Not d.Dead Then Die(d)
        End Sub

        ''' <summary>Damage unless invincible or proof against the cause ("bullet", "fire", "explosion", "collision", "melee").</summary>
        Public Function Damage(d As EntityData, amount As Integer, cause As String, bone As Integer, Optional print As Boolean = True) As Boolean
            If Not d.Exists OrElse d.Dead OrElse d.Invincible OrElse amount <= 0 Then Return False
            Select Case cause
                Case "bullet" : If d.BulletProof Then Return False
                Case "fire" : If d.FireProof Then Return False
                Case "explosion" : If d.ExplosionProof Then Return False
                Case "collision" : If d.CollisionProof Then Return False
                Case "melee" : If d.MeleeProof Then Return False
            End Select
            d.Health = System.Math.Max(0, d.Health - amount)
            If d.Kind = EntityKind.Ped AndAlso bone <> 0 Then d.LastDamageBone = bone
            If d.Kind = EntityKind.Vehicle Then d.EngineHealth -= amount / 2.0F
            If print Then Me.Print(String.Format("damage {0} -{1} {2} ({3}/{4})", d, amount, cause, d.Health, d.MaxHealth))
            If d.Health <= 0 Then Die(d)
            Return True
        End Function

        Private Sub Die(d As EntityData)
            d.Dead = True
            d.Health = 0
            Print("dead " & d.ToString())
        End Sub

        Public Sub SetOnFire(d As EntityData, burning As Boolean)
            If Not d.Exists OrElse d.OnFire = burning Then Return
            d.OnFire = burning
            Print(d.ToString() & If(burning, " on fire", " fire out"))
        End Sub

        Public Sub ClearTasks(d As EntityData, immediately As Boolean)
            If Not d.Exists Then Return
            d.TasksCleared += 1
            d.Anims.Clear()
            If immediately Then d.Ragdoll = False : LeaveVehicle(d)
        End Sub

        Public Function Occupant(vehicle As EntityData, seat As Integer) As EntityData
            Return Entities.FirstOrDefault(Function(p) p.InVehicle = vehicle.Handle AndAlso p.Seat = seat AndAlso vehicle.Exists)
        End Function

        Public Sub SetIntoVehicle(ped As EntityData, vehicle As EntityData, seat As Integer)
            If Not ped.Exists OrElse Not vehicle.Exists OrElse ped.Kind <> EntityKind.Ped OrElse vehicle.Kind <> EntityKind.Vehicle Then Return
            If seat < -1 OrElse seat > vehicle.Model.SeatCount - 2 Then Return
            Dim other = Occupant(vehicle, seat)
            If other Is ped Then Return
            If other IsNot Nothing Then LeaveVehicle(other)
            LeaveVehicle(ped)
            ped.AttachedTo = 0 : ped.InVehicle = vehicle.Handle : ped.Seat = seat : ped.Velocity = Vector3.Zero
            Place(ped, 0)
            Print(String.Format("{0} enters {1} seat {2}", ped, vehicle, seat))
        End Sub

        Public Sub LeaveVehicle(ped As EntityData)
            If ped.InVehicle = 0 Then Return
            Dim v = Data(ped.InVehicle)
            ped.InVehicle = 0
            ' The ped is out at once, placed 0.6 m beyond the vehicle's left side, whereas
            ' TASK_LEAVE_VEHICLE in the game plays an exit over time.
            Dim p = v.ToWorld(New Vector3(-(v.Model.Size.X / 2 + 0.6F), 0, 0))
            ped.Position = New Vector3(p.X, p.Y, ped.RestHeight) : ped.Velocity = Vector3.Zero
            ped.Rotation = New Vector3(0, 0, v.Rotation.Z)
            Print(String.Format("{0} leaves {1}", ped, v))
        End Sub

        Public Shared Function WeaponModel(weapon As Integer) As String
            Select Case weapon
                Case GTA.Native.WeaponHash.PumpShotgun : Return "w_sg_pumpshotgun"
                Case GTA.Native.WeaponHash.SawnOffShotgun : Return "w_sg_sawnoff"
                Case GTA.Native.WeaponHash.AssaultShotgun : Return "w_sg_assaultshotgun"
                Case GTA.Native.WeaponHash.BullpupShotgun : Return "w_sg_bullpupshotgun"
                Case GTA.Native.WeaponHash.HeavyShotgun : Return "w_sg_heavyshotgun"
                Case GTA.Native.WeaponHash.DoubleBarrelShotgun : Return "w_sg_doublebarrel"
                ' Only these shotguns get a prop in the hand; any other gun shows none here,
                ' unlike the game, where each gun has its own model.
                Case Else : Return Nothing
            End Select
        End Function

        Public Sub GiveWeapon(ped As EntityData, weapon As Integer, ammo As Integer, equip As Boolean)
            If Not ped.Exists OrElse ped.Kind <> EntityKind.Ped OrElse weapon = GTA.Native.WeaponHash.Unarmed Then Return
            Dim had As Integer
            ped.Weapons.TryGetValue(weapon, had)
            ped.Weapons(weapon) = had + ammo
            If equip Then SelectWeapon(ped, weapon)
        End Sub

        ''' <summary>Puts the weapon in hand; a gun shows as its prop attached to the right hand (PH_R_Hand).</summary>
        Public Sub SelectWeapon(ped As EntityData, weapon As Integer)
            If Not ped.Exists OrElse (ped.Weapon = weapon AndAlso Data(ped.WeaponProp).Exists) Then Return
            If ped.WeaponProp <> 0 Then
                Dim old = ped.WeaponProp
                ped.WeaponProp = 0
                Delete(Data(old))
            End If
            ped.Weapon = weapon
            Dim name = WeaponModel(weapon)
            If name Is Nothing Then Return
            Dim gun = Create(Models.Get(name), ped.Position)
            gun.Collision = False
            ped.WeaponProp = gun.Handle
            Attach(gun, ped, 28422, Vector3.Zero, Vector3.Zero)
        End Sub

        Public Sub RemoveWeapons(ped As EntityData)
            ped.Weapons.Clear()
            SelectWeapon(ped, GTA.Native.WeaponHash.Unarmed)
        End Sub

        ''' <summary>SET_PLAYER_MODEL: same handle and seat, new model; weapons and outfit reset.</summary>
        Public Sub SetPlayerModel(hash As Integer)
            Dim m = Models.Get(hash)
            If m.Kind <> EntityKind.Ped OrElse m Is Player.Model Then Return
            Print(String.Format("model #{0} {1} -> {2}", Player.Handle, Player.Model, m))
            ' The player keeps the same handle and EntityData. In the game, changing the player's
            ' model gives the player a new ped handle.
            Player.Model = m
            RemoveWeapons(Player)
            For i = 0 To 11 : Player.Drawable(i) = 0 : Player.Texture(i) = 0 : Next
            For i = 0 To 9 : Player.PropIndex(i) = -1 : Player.PropTexture(i) = 0 : Next
            Player.Anims.Clear()
        End Sub

        ''' <summary>Recorded and printed; damages and pushes entities within 3 + 2 * scale metres unless explosion-proof.</summary>
        Public Sub Explode(pos As Vector3, type As Integer, damageScale As Single, shake As Single, owner As Integer, invisible As Boolean)
            Explosions.Add(New Explosion With {.Position = pos, .Type = type, .DamageScale = damageScale, .CameraShake = shake, .Owner = owner, .Invisible = invisible, .Time = Date.Now})
            Dim name = [Enum].GetName(GetType(GTA.ExplosionType), type)
            Print(String.Format("explosion {0} at {1} scale {2:0.##}", If(name, CStr(type)), pos, damageScale))
            ' The explosion type is only recorded and printed; reach and damage come from the
            ' scale alone. The game gives each explosion type its own.
            Dim radius = 3 + 2 * System.Math.Max(0, damageScale)
            For Each e In Entities.ToArray()
                Dim dist = e.Position.DistanceTo(pos)
                If dist >= radius OrElse e.ExplosionProof OrElse e.Invincible Then Continue For
                Dim f = 1 - dist / radius
                Damage(e, CInt(250 * f), "explosion", If(e.Kind = EntityKind.Ped, 24818, 0))
                If e.Kind = EntityKind.Ped AndAlso e.CanRagdoll AndAlso e.InVehicle = 0 Then e.Ragdoll = True : e.RagdollUntil = Date.Now.AddSeconds(2)
                ApplyForce(e, Vector3.Normalize(e.Position - pos + Vector3.WorldUp) * (5 * f))
            Next
        End Sub

        Public Function StartFire(pos As Vector3) As Integer
            Dim f As New Fire With {.Id = nextId, .Position = pos, .Started = Date.Now}
            nextId += 1
            ' Fires here are only recorded: they neither burn nearby entities nor spread, unlike
            ' fires in the game.
            Fires.Add(f)
            Print(String.Format("fire #{0} at {1}", f.Id, pos))
            Return f.Id
        End Function

        Public Sub RemoveFire(id As Integer)
            Dim f = Fires.Find(Function(x) x.Id = id AndAlso Not x.Removed)
            If f Is Nothing Then Return
            f.Removed = True
            Print(String.Format("fire #{0} out", id))
        End Sub

        Public Function AddDecal(type As Integer, pos As Vector3, width As Single, height As Single) As Integer
            Decals.Add(New Decal With {.Type = type, .Position = pos, .Width = width, .Height = height})
            nextId += 1
            Return nextId - 1
        End Function

        Public Sub PlaySound(name As String, soundSet As String, entity As Integer)
            Sounds.Add(New Sound With {.Name = name, .SoundSet = soundSet, .Entity = entity, .Time = Date.Now})
        End Sub

        Public Function StartEffect(looped As Boolean, fx As String, asset As String, ent As EntityData, bone As Integer, offset As Vector3, rotation As Vector3, scale As Single) As Effect
            If Not ent.Exists Then Return Nothing
            Dim e As New Effect With {.Fx = fx, .Asset = asset, .Entity = ent.Handle, .Bone = bone, .Offset = offset, .Rotation = rotation, .Scale = scale}
            If looped Then
                e.Handle = nextFx : nextFx += 1
                LoopedEffects.Add(e)
            Else
                TriggeredEffects.Add(e)
            End If
            Return e
        End Function

        ''' <summary>A repeated subtitle with the same text only extends the one showing.</summary>
        Public Sub ShowSubtitle(text As String, duration As Integer)
            Dim last = Subtitles.LastOrDefault()
            If last IsNot Nothing AndAlso last.Text = text AndAlso last.Shown.AddMilliseconds(last.Duration) >= Date.Now Then
                last.Shown = Date.Now : last.Duration = duration
                Return
            End If
            Subtitles.Add(New Subtitle With {.Text = text, .Duration = duration, .Shown = Date.Now})
            Print("subtitle: " & text)
        End Sub

        Public Sub Notify(text As String)
            Notifications.Add(text)
            Print("notification: " & text)
        End Sub

        Public Sub Fade(out As Boolean, ms As Integer)
            ' FadedOut flips at once; the game only reports the screen faded out after the fade's
            ' duration has passed.
            FadedOut = out
            Fades.Add(If(out, "out ", "in ") & ms)
            Print(String.Format("fade {0} {1}", If(out, "out", "in"), ms))
        End Sub

        Public ReadOnly Property CameraPosition As Vector3
            Get
                Dim pivot = Player.Position + New Vector3(0, 0, 0.7F)
                Return pivot - CameraDirection * If(Player.InVehicle <> 0, 6, 3.5F)
            End Get
        End Property

        ''' <summary>Points the camera from its pivot above the player at a point.</summary>
        Public Sub Aim(target As Vector3)
            Dim d = Vector3.Normalize(target - (Player.Position + New Vector3(0, 0, 0.7F)))
            If d <> Vector3.Zero Then CameraDirection = d
        End Sub

        Public Function IsOnScreen(d As EntityData) As Boolean
            If Not d.Exists OrElse Not d.Visible Then Return False
            Dim v = d.Position - CameraPosition
            ' A cone of about 50 degrees around the camera direction, within 500 m, stands in for
            ' the game's view frustum, and nothing blocks the view.
            Return v.Length() < 500 AndAlso Dot(Vector3.Normalize(v), CameraDirection) > 0.64F
        End Function

        Public Function IsInWater(d As EntityData) As Boolean
            Return Water AndAlso d.Exists AndAlso d.InVehicle = 0 AndAlso d.Position.Z - d.RestHeight <= 0.05F
        End Function

        Public Function IsOnAllWheels(d As EntityData) As Boolean
            Return d.Exists AndAlso d.Kind = EntityKind.Vehicle AndAlso Not Water AndAlso d.AttachedTo = 0 AndAlso
                d.Position.Z <= d.RestHeight + 0.05F AndAlso System.Math.Abs(d.Rotation.X) < 30 AndAlso System.Math.Abs(d.Rotation.Y) < 30
        End Function

        Public Function Touching(a As EntityData, b As EntityData) As Boolean
            Return a.Exists AndAlso b.Exists AndAlso a IsNot b AndAlso a.Position.DistanceTo(b.Position) < a.Radius + b.Radius + 0.1F
        End Function

        Public Function Nearby(pos As Vector3, radius As Single) As List(Of EntityData)
            Return Entities.Where(Function(e) e.Position.DistanceTo(pos) <= radius).ToList()
        End Function

        ''' <summary>The same entity, attached one to the other, or a vehicle and its occupants.</summary>
        Public Function Related(a As EntityData, b As EntityData) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return False
            Return a.Handle = b.Handle OrElse a.AttachedTo = b.Handle OrElse b.AttachedTo = a.Handle OrElse
                a.InVehicle = b.Handle OrElse b.InVehicle = a.Handle OrElse (a.InVehicle <> 0 AndAlso a.InVehicle = b.InVehicle)
        End Function

        ''' <summary>
        ''' Segment (or capsule of the given radius) against the ground (not while water is on) and, unless mapOnly,
        ''' the collision spheres of entities with collision on. A sphere the segment starts inside is not hit.
        ''' </summary>
        Public Function Raycast(source As Vector3, target As Vector3, radius As Single, mapOnly As Boolean, ignore As EntityData) As GTA.RaycastResult
            ' Entities are hit as spheres of their model's radius, and the ground is the plane Z =
            ' 0, unlike the game's collision shapes and terrain.
            Dim dir = target - source
            Dim best As Single = 2, normal As Vector3, hit As EntityData = Nothing
            If Not Water AndAlso source.Z - radius > 0 AndAlso target.Z - radius <= 0 Then
                best = (source.Z - radius) / (source.Z - target.Z) : normal = Vector3.WorldUp
            End If
            If Not mapOnly AndAlso dir <> Vector3.Zero Then
                For Each e In Entities
                    If Not e.Collision OrElse Related(e, ignore) Then Continue For
                    Dim r = e.Radius + radius, oc = source - e.Position
                    Dim c = Dot(oc, oc) - r * r
                    If c <= 0 Then Continue For
                    Dim a = Dot(dir, dir), b = 2 * Dot(oc, dir)
                    Dim disc = b * b - 4 * a * c
                    If disc < 0 Then Continue For
                    Dim t = CSng((-b - System.Math.Sqrt(disc)) / (2 * a))
                    If t >= 0 AndAlso t <= 1 AndAlso t < best Then best = t : hit = e : normal = Vector3.Normalize(source + dir * t - e.Position)
                Next
            End If
            If best > 1 Then Return New GTA.RaycastResult()
            Dim p = source + dir * best
            If hit Is Nothing Then p.Z = 0
            Return New GTA.RaycastResult(p, normal, hit?.Api)
        End Function

        Friend Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Function ControlPressed(c As Integer, disabledQuery As Boolean) As Boolean
            Return Held.Contains(c) AndAlso (disabledQuery OrElse Not Disabled.Contains(c))
        End Function

        Public Function ControlJustPressed(c As Integer, disabledQuery As Boolean) As Boolean
            Return justPressed.Contains(c) AndAlso (disabledQuery OrElse Not Disabled.Contains(c))
        End Function

        Public Function ControlJustReleased(c As Integer, disabledQuery As Boolean) As Boolean
            Return justReleased.Contains(c) AndAlso (disabledQuery OrElse Not Disabled.Contains(c))
        End Function

        ''' <summary>Starts a frame: control edges from what is held, no control disabled, nothing drawn.</summary>
        Public Sub BeginFrame()
            justPressed = New HashSet(Of Integer)(Held.Except(prevHeld))
            justReleased = New HashSet(Of Integer)(prevHeld.Except(Held))
            prevHeld = New HashSet(Of Integer)(Held)
            Disabled.Clear()
            MouseY = PendingMouseY : PendingMouseY = 0
            Drawing = New FrameDraws()
        End Sub

        ''' <summary>Ends a frame; when scripts ran in it, its drawing becomes Drawn and changed screen text is printed.</summary>
        Public Sub EndFrame(scriptsRan As Boolean)
            If Not scriptsRan Then Return
            Drawn = Drawing
            Dim text = String.Join(" | ", Drawn.Texts.Select(Function(t) t.Text))
            If text <> lastScreenText Then Print("screen text: " & If(text = "", "(none)", text))
            lastScreenText = text
        End Sub

        ''' <summary>One world step of dt seconds: animations, ragdoll, fire, driving, shooting, motion (gravity, air drag on props, big props block, ground friction), collisions, attachments.</summary>
        Public Sub [Step](dt As Single)
            Dim now = Date.Now
            For Each d In Entities.ToArray()
                d.Shooting = False : d.HasImpact = False
                For i = d.Anims.Count - 1 To 0 Step -1
                    Dim a = d.Anims(i)
                    a.Time += dt * 1000 / ClipMs * a.Speed
                    If a.Time >= 1 Then
                        If (a.Flags And 1) <> 0 Then
                            a.Time -= CSng(System.Math.Floor(a.Time))
                        ElseIf (a.Flags And 2) <> 0 Then
                            a.Time = 1
                        Else
                            d.Anims.RemoveAt(i)
                        End If
                    End If
                Next
                If d.Ragdoll AndAlso now >= d.RagdollUntil Then d.Ragdoll = False
                If d.OnFire Then
                    If IsInWater(d) OrElse d.Dead Then
                        SetOnFire(d, False)
                    Else
                        d.Burn += 20 * dt
                        If d.Burn >= 1 Then Damage(d, CInt(System.Math.Floor(d.Burn)), "fire", 0, False) : d.Burn -= CSng(System.Math.Floor(d.Burn))
                    End If
                End If
            Next
            Drive(dt)
            Shoot()
            For Each d In Entities
                If d.AttachedTo <> 0 OrElse d.InVehicle <> 0 Then Continue For
                If d.Frozen Then d.Velocity = Vector3.Zero : Continue For
                ' Ground height is the same everywhere: an entity rests with its centre RestHeight
                ' above Z = 0, whereas the game has real terrain under each entity.
                Dim rest = d.RestHeight
                Dim grounded = d.Position.Z <= rest + 0.01F
                If d.Gravity AndAlso Not (grounded AndAlso d.Velocity.Z <= 0) Then d.Velocity += New Vector3(0, 0, -9.81F * dt)
                If d.Kind = EntityKind.Prop AndAlso Not grounded Then d.Velocity = d.Velocity * System.Math.Max(0, 1 - 2 * dt)
                Dim speed = d.Velocity.Length()
                If speed > d.MaxSpeed Then d.Velocity = d.Velocity * (d.MaxSpeed / speed)
                Dim from = d.Position, dest = d.Position + d.Velocity * dt
                Dim wall = Obstacle(d, from, dest)
                If wall IsNot Nothing Then
                    Dim n = from - wall.Position
                    n = Vector3.Normalize(New Vector3(n.X, n.Y, 0))
                    Dim into = Dot(d.Velocity, n)
                    If into < 0 Then d.Velocity -= n * into
                    dest = New Vector3(from.X, from.Y, dest.Z)
                    d.Collided = True
                End If
                If dest.Z <= rest Then
                    dest.Z = rest
                    Dim v = d.Velocity
                    If v.Z < 0 Then v.Z = 0
                    If d Is DrivenVehicle() Then
                    ElseIf d.Kind = EntityKind.Ped Then
                        v = v * System.Math.Max(0, 1 - 6 * dt)
                    Else
                        v = v * System.Math.Max(0, 1 - If(d.Kind = EntityKind.Vehicle, 0.5F, 3) * dt)
                    End If
                    d.Velocity = v
                End If
                d.Position = dest
                If d.RecordsCollisions AndAlso d.Collision Then RecordCollisions(d, from, dest)
            Next
            For Each d In Entities
                Place(d, 0)
            Next
        End Sub

        ''' <summary>
        ''' A big prop (radius 0.5 or more, collision on, not attached) that a moving ped or vehicle would come
        ''' closer to than the prop's radius plus half the mover's length: it stops the mover's level motion.
        ''' </summary>
        Private Function Obstacle(d As EntityData, from As Vector3, dest As Vector3) As EntityData
            If d.Kind = EntityKind.Prop OrElse Not d.Collision Then Return Nothing
            Dim flat = Function(v As Vector3) New Vector3(v.X, v.Y, 0)
            Return Entities.FirstOrDefault(Function(e) e.Kind = EntityKind.Prop AndAlso e.Radius >= 0.5F AndAlso e.Collision AndAlso e.AttachedTo = 0 AndAlso
                Not Related(d, e) AndAlso Not d.NoCollisionWith.Contains(e.Handle) AndAlso
                flat(dest - e.Position).Length() < e.Radius + d.Model.Size.Y / 2 + 0.2F AndAlso flat(dest - e.Position).Length() < flat(from - e.Position).Length())
        End Function

        ''' <summary>A move that ends on the ground or passes within the sum of radii of another colliding entity.</summary>
        Private Sub RecordCollisions(d As EntityData, from As Vector3, dest As Vector3)
            If dest.Z <= d.RestHeight + 0.01F Then d.Collided = True
            If from = dest Then Return
            Dim seg = dest - from, len2 = Dot(seg, seg)
            For Each e In Entities
                If Not e.Collision OrElse Related(d, e) OrElse d.NoCollisionWith.Contains(e.Handle) OrElse e.NoCollisionWith.Contains(d.Handle) Then Continue For
                Dim t = System.Math.Max(0, System.Math.Min(1, Dot(e.Position - from, seg) / len2))
                If (from + seg * t).DistanceTo(e.Position) < d.Radius + e.Radius Then
                    d.Collided = True
                    If e.RecordsCollisions Then e.Collided = True
                End If
            Next
        End Sub

        ''' <summary>Attached entities follow their parent's bone; peds in vehicles sit in their seat.</summary>
        Private Sub Place(d As EntityData, depth As Integer)
            If depth > 8 Then Return
            If d.AttachedTo <> 0 Then
                Dim p = Data(d.AttachedTo)
                If Not p.Exists Then d.AttachedTo = 0 : Return
                Place(p, depth + 1)
                d.Position = p.ToWorld(If(p.BoneOffset(d.AttachBone), Vector3.Zero) + d.AttachOffset)
                d.Rotation = p.Rotation + d.AttachRotation
                d.Velocity = p.Velocity
            ElseIf d.InVehicle <> 0 Then
                Dim v = Data(d.InVehicle)
                If Not v.Exists Then d.InVehicle = 0 : Return
                Place(v, depth + 1)
                d.Position = v.ToWorld(New Vector3(0, -0.2F * (d.Seat + 1), v.Model.Size.Z * 0.3F))
                d.Rotation = v.Rotation
            End If
        End Sub

        Private Function DrivenVehicle() As EntityData
            If Player.InVehicle = 0 OrElse Player.Seat <> -1 OrElse Player.Dead Then Return Nothing
            Dim v = Data(Player.InVehicle)
            Return If(v.Exists AndAlso v.AttachedTo = 0 AndAlso Not v.Frozen, v, Nothing)
        End Function

        ''' <summary>
        ''' The player's vehicle on the ground: accelerate (71) up to 40 m/s (raised by MODIFY_VEHICLE_TOP_SPEED %),
        ''' brake (72), turn left / right (63 / 64); sideways slip is damped.
        ''' </summary>
        Private Sub Drive(dt As Single)
            Dim v = DrivenVehicle()
            If v Is Nothing OrElse v.Position.Z > v.RestHeight + 0.05F Then Return
            Dim fwd As New Vector3(CSng(-System.Math.Sin(v.Rotation.Z * System.Math.PI / 180)), CSng(System.Math.Cos(v.Rotation.Z * System.Math.PI / 180)), 0)
            Dim s = Dot(v.Velocity, fwd)
            Dim lat = v.Velocity - fwd * s
            lat.Z = 0
            ' Speed, braking and steering follow this simple model, not the game's per-vehicle
            ' handling. For example, TopSpeedModifier 50 raises the cap to 40 * 1.5 = 60 m/s.
            Dim top = 40 * (1 + v.TopSpeedModifier / 100)
            If ControlPressed(71, False) Then
                If s < top Then s = System.Math.Min(top, s + 12 * dt)
            ElseIf ControlPressed(72, False) Then
                s = System.Math.Max(-8, s - 20 * dt)
            Else
                s -= System.Math.Sign(s) * System.Math.Min(System.Math.Abs(s), 1.5F * dt)
            End If
            Dim turn = If(ControlPressed(63, False), 1, 0) - If(ControlPressed(64, False), 1, 0)
            If turn <> 0 AndAlso System.Math.Abs(s) > 0.5 Then
                v.Rotation = New Vector3(v.Rotation.X, v.Rotation.Y, v.Rotation.Z + turn * 60 * dt * System.Math.Sign(s))
                fwd = New Vector3(CSng(-System.Math.Sin(v.Rotation.Z * System.Math.PI / 180)), CSng(System.Math.Cos(v.Rotation.Z * System.Math.PI / 180)), 0)
            End If
            v.Velocity = fwd * s + lat * System.Math.Max(0, 1 - 5 * dt) + New Vector3(0, 0, v.Velocity.Z)
            v.EngineRunning = True
        End Sub

        ''' <summary>The player fires every 250 ms while holding a gun and INPUT_ATTACK (24) is pressed and not disabled; the shot hits what the camera ray hits.</summary>
        Private Sub Shoot()
            Dim p = Player
            If p.Weapon = GTA.Native.WeaponHash.Unarmed OrElse p.Dead OrElse Not ControlPressed(24, False) OrElse Date.Now < p.NextShot Then Return
            p.NextShot = Date.Now.AddMilliseconds(250)
            p.Shooting = True
            Dim cam = CameraPosition
            Dim r = Raycast(cam, cam + CameraDirection * 200, 0, False, p)
            If Not r.DitHitAnything Then Return
            p.HasImpact = True : p.Impact = r.HitCoords
            If Not r.DitHitEntity Then Return
            Dim e = r.HitEntity.D
            Dim bone = 0
            If e.Kind = EntityKind.Ped Then bone = Models.PedBones.OrderBy(Function(b) e.ToWorld(b.Value).DistanceTo(r.HitCoords)).First().Key
            ' Every hit takes 25 health, and every gun fires once per 250 ms, whereas in the game
            ' damage and fire rate depend on the weapon.
            Damage(e, 25, "bullet", bone)
        End Sub
    End Class

End Namespace
