' Stand-in for the game and its script hook: the hook's part. Loads a script DLL, ticks its scripts
' in real time and takes typed commands (from standard input, or from tests through the same methods).
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA.Math

Namespace Hook

    Public Class Host
        ''' <summary>The host Script.Wait runs frames on (the one constructed last).</summary>
        Public Shared Property Current As Host
        Public Const FrameMs As Integer = 16

        Public ReadOnly Property World As WorldState
        Public ReadOnly Scripts As New List(Of GTA.Script)
        ''' <summary>Exceptions out of script constructors, Tick and KeyDown; such a script is not run again.</summary>
        Public ReadOnly Errors As New List(Of Exception)
        Public Property Quitting As Boolean

        Private ReadOnly slots As New List(Of Slot)
        Private lastStep As Date = Date.Now
        ''' <summary>How many triggered effects the previous State had counted.</summary>
        Private triggeredSeen As Integer

        Private Class Slot
            Public Script As GTA.Script
            Public NextTick As Date
            Public Busy, Stopped As Boolean
        End Class

        ''' <summary>Resets the world (fresh player, no entities, empty screen, no controls held) and constructs every non-abstract GTA.Script subclass in the DLL.</summary>
        Public Sub New(dllPath As String)
            World = New WorldState()
            WorldState.Current = World
            Current = Me
            Dim asm = Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(dllPath))
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t In types.Where(Function(x) x.IsSubclassOf(GetType(GTA.Script)) AndAlso Not x.IsAbstract)
                Dim s As New Slot With {.NextTick = Date.Now}
                Try
                    s.Script = DirectCast(Activator.CreateInstance(t, True), GTA.Script)
                    Scripts.Add(s.Script) : slots.Add(s)
                    World.Print("script " & t.FullName & " loaded")
                Catch ex As Reflection.TargetInvocationException
                    Fail(t.FullName & ".New", ex.InnerException)
                End Try
            Next
        End Sub

        Public ReadOnly Property Output As List(Of String)
            Get
                Return World.Output
            End Get
        End Property

        Private Sub Fail(where As String, ex As Exception)
            Errors.Add(ex)
            World.Print(String.Format("error in {0}: {1}: {2}", where, ex.GetType().Name, ex.Message))
        End Sub

        Private Sub Guard(s As Slot, what As String, action As Action)
            s.Busy = True
            Try
                action()
            Catch ex As Exception
                s.Stopped = True
                Fail(s.Script.GetType().FullName & "." & what, ex)
                World.Print("script " & s.Script.GetType().FullName & " stopped")
            Finally
                s.Busy = False
            End Try
        End Sub

        ''' <summary>One frame: controls, the due ticks of scripts not inside Wait, one world step.</summary>
        Private Sub Frame()
            World.BeginFrame()
            Dim ran = False
            For Each s In slots.ToArray()
                If s.Busy OrElse s.Stopped OrElse Date.Now < s.NextTick Then Continue For
                s.NextTick = Date.Now.AddMilliseconds(s.Script.Interval)
                ran = True
                Guard(s, "Tick", AddressOf s.Script.RaiseTick)
            Next
            Dim now = Date.Now
            World.Step(CSng(System.Math.Min(0.05, (now - lastStep).TotalSeconds)))
            lastStep = now
            World.EndFrame(ran)
        End Sub

        ''' <summary>Frames in real time for ms (at least one). Script.Wait lands here too.</summary>
        Friend Sub RunFrames(ms As Integer)
            Dim until = Date.Now.AddMilliseconds(ms)
            Do
                Dim start = Date.Now
                Frame()
                Dim rest = FrameMs - CInt((Date.Now - start).TotalMilliseconds)
                If rest > 0 Then Threading.Thread.Sleep(rest)
            Loop While Date.Now < until
        End Sub

        Public Sub Run(ms As Integer)
            RunFrames(ms)
        End Sub

        ''' <summary>KeyDown to every script (the key reads as held meanwhile).</summary>
        Public Sub Key(k As Keys)
            ' The key reads as held only while KeyDown is being sent to the scripts, and is let go
            ' again afterwards unless HoldKey had already set it; a real key press stays held for
            ' as long as the key is physically down.
            Dim wasHeld = Not World.KeysHeld.Add(k)
            For Each s In slots.ToArray()
                If Not s.Stopped AndAlso Not s.Busy Then Guard(s, "KeyDown", Sub() s.Script.RaiseKeyDown(New KeyEventArgs(k)))
            Next
            If Not wasHeld Then World.KeysHeld.Remove(k)
        End Sub

        Public Sub Hold(control As Integer, down As Boolean)
            If down Then World.Held.Add(control) Else World.Held.Remove(control)
        End Sub

        Public Sub HoldKey(k As Keys, down As Boolean)
            If down Then World.KeysHeld.Add(k) Else World.KeysHeld.Remove(k)
        End Sub

        Public Sub Press(control As Integer, ms As Integer)
            Hold(control, True)
            RunFrames(ms)
            Hold(control, False)
        End Sub

        ''' <summary>Holds or lets go a control (INPUT_* name or number), else a key (by name).</summary>
        Private Sub HoldNamed(name As String, down As Boolean)
            Dim c = ControlIndex(name)
            If c >= 0 Then Hold(c, down) Else HoldKey(DirectCast([Enum].Parse(GetType(Keys), name, True), Keys), down)
        End Sub

        ''' <summary>A hit as in the game: a ped's on SKEL_Spine3 (24818), which becomes its last damage bone; a vehicle's on body and engine.</summary>
        Public Function DamageEntity(d As EntityData, amount As Integer) As Boolean
            ' Every ped hit here lands on SKEL_Spine3 (24818), which then becomes the ped's last
            ' damage bone, and every vehicle hit lands on body and engine; in the game, the bone
            ' and part depend on where the hit actually lands.
            Return World.Damage(d, amount, "hit", If(d.Kind = EntityKind.Ped, 24818, 0))
        End Function

        ''' <summary>Creates a ped, vehicle or prop (not below the ground); Nothing (and a printed line) when the model is not of that kind.</summary>
        Public Function Spawn(kind As String, model As String, pos As Vector3) As GTA.Entity
            Dim m = Models.Get(model)
            If Not String.Equals(m.Kind.ToString(), kind, StringComparison.OrdinalIgnoreCase) Then
                World.Print(String.Format("cannot spawn {0} {1}: it is a {2} model", kind, model, m.Kind.ToString().ToLowerInvariant()))
                Return Nothing
            End If
            ' A spawn is raised to at least half the model's height, so it never starts below the
            ' ground; the game's create natives place the entity at the Z they are given.
            Return World.Create(m, New Vector3(pos.X, pos.Y, System.Math.Max(pos.Z, m.Size.Z / 2))).Api
        End Function

        ''' <summary>The player into the driver seat of the nearest vehicle.</summary>
        Public Function Enter() As Boolean
            Dim p = World.Player
            Dim v = World.Entities.Where(Function(e) e.Kind = EntityKind.Vehicle AndAlso e.Handle <> p.InVehicle).
                OrderBy(Function(e) e.Position.DistanceTo(p.Position)).FirstOrDefault()
            If v Is Nothing Then Return False
            World.SetIntoVehicle(p, v, -1)
            Return p.InVehicle = v.Handle
        End Function

        Public Sub ExitVehicle()
            World.LeaveVehicle(World.Player)
        End Sub

        Public Sub Aim(pos As Vector3)
            World.Aim(pos)
        End Sub

        ''' <summary>Gives the player a WeaponHash weapon (by name) and puts it in hand.</summary>
        Public Function GiveWeapon(name As String) As Boolean
            Dim w As GTA.Native.WeaponHash
            If Not [Enum].TryParse(name, True, w) Then Return False
            If w = GTA.Native.WeaponHash.Unarmed Then World.SelectWeapon(World.Player, w) Else World.GiveWeapon(World.Player, w, 250, True)
            World.Print("player weapon " & w.ToString())
            Return True
        End Function

        Public Sub SetWater(isOn As Boolean)
            World.Water = isOn
            World.Print("water " & If(isOn, "on", "off"))
        End Sub

        Public Sub SetController(isOn As Boolean)
            World.Controller = isOn
            World.Print("controller " & If(isOn, "on", "off"))
        End Sub

        ''' <summary>The mouse's Y change for the next frame.</summary>
        Public Sub MoveMouseY(v As Single)
            World.PendingMouseY = v
        End Sub

        ''' <summary>An effect's name, and for one on a bone "on" the bone's name where the model names it, else its index.</summary>
        Private Shared Function FxLabel(e As EntityData, fx As Effect) As String
            Dim bone = fx.Bone
            If bone = 0 Then Return fx.Fx
            Dim name = If(e.Kind = EntityKind.Ped, Models.PedBoneNames.FirstOrDefault(Function(b) b.Value = bone).Key,
                          If(bone > 0 AndAlso bone <= e.Model.Bones.Count, e.Model.Bones(bone - 1).Key, Nothing))
            Return fx.Fx & " on " & If(name, CStr(bone))
        End Function

        ''' <summary>
        ''' The player, then one line per entity: with its running looped effects, the one-shot effects triggered
        ''' on it since the previous State, a vehicle's proofs and top-speed modifier, an attachment's rotation.
        ''' </summary>
        Public Function State() As String
            Dim p = World.Player
            Dim lines As New List(Of String) From {
                String.Format("player #{0} {1} health {2}/{3} weapon {4} wanted {5} camera {6}{7}{8}", p.Handle, p.Model, p.Health, p.MaxHealth,
                              CType(p.Weapon, GTA.Native.WeaponHash), World.WantedLevel, World.CameraDirection, If(World.Water, " water", ""), If(World.Controller, " controller", ""))}
            For Each e In World.Entities
                Dim s = String.Format("{0} at {1} heading {2:0} speed {3:0.0} health {4}/{5}", e, e.Position, e.Rotation.Z, e.Velocity.Length(), e.Health, e.MaxHealth)
                If e.Dead Then s &= " dead"
                If Not e.Visible Then s &= " invisible"
                If e.Frozen Then s &= " frozen"
                If Not e.Collision Then s &= " no-collision"
                If e.Invincible Then s &= " invincible"
                If e.OnFire Then s &= " on-fire"
                If e.Ragdoll Then s &= " ragdoll"
                If e.Alpha <> 255 Then s &= " alpha " & e.Alpha
                If e.AttachedTo <> 0 Then s &= String.Format(" attached to #{0} bone {1} rotation {2}", e.AttachedTo, e.AttachBone, e.AttachRotation)
                If e.InVehicle <> 0 Then s &= String.Format(" in #{0} seat {1}", e.InVehicle, e.Seat)
                If e.Weapon <> GTA.Native.WeaponHash.Unarmed Then s &= " weapon " & CType(e.Weapon, GTA.Native.WeaponHash).ToString()
                For Each a In e.Anims
                    s &= String.Format(CultureInfo.InvariantCulture, " anim {0}/{1}@{2:0.00}", a.Dict, a.Name, a.Time)
                Next
                For Each fx In World.LoopedEffects.Where(Function(x) x.Entity = e.Handle AndAlso Not x.Stopped)
                    s &= " fx " & FxLabel(e, fx)
                Next
                For Each g In World.TriggeredEffects.Skip(triggeredSeen).Where(Function(x) x.Entity = e.Handle).GroupBy(Function(x) FxLabel(e, x))
                    s &= String.Format(" triggered {0}x {1}", g.Count(), g.Key)
                Next
                If e.Kind = EntityKind.Vehicle Then
                    Dim proofs = {If(e.BulletProof, "bullet", ""), If(e.FireProof, "fire", ""), If(e.ExplosionProof, "explosion", ""),
                                  If(e.CollisionProof, "collision", ""), If(e.MeleeProof, "melee", ""), If(e.DrownProof, "drown", "")}.Where(Function(x) x <> "")
                    If proofs.Any() Then s &= " proofs " & String.Join(",", proofs)
                    If e.TopSpeedModifier <> 0 Then s &= String.Format(CultureInfo.InvariantCulture, " top speed {0:+0.#;-0.#}%", e.TopSpeedModifier)
                End If
                lines.Add(s)
            Next
            triggeredSeen = World.TriggeredEffects.Count
            Return String.Join(vbLf, lines)
        End Function

        ''' <summary>What is on screen now: subtitle, texts of the last frame, other drawn things, fade.</summary>
        Public Function Screen() As String
            Dim lines As New List(Of String)
            Dim sub1 = World.Subtitles.LastOrDefault()
            If sub1 IsNot Nothing AndAlso sub1.Shown.AddMilliseconds(sub1.Duration) >= Date.Now Then lines.Add("subtitle: " & sub1.Text)
            Dim d = World.Drawn
            For Each t In d.Texts
                lines.Add(String.Format(CultureInfo.InvariantCulture, "text: {0} at ({1:0.00}, {2:0.00})", t.Text, t.X, t.Y))
            Next
            For Each t In d.Textures
                lines.Add("texture: " & t.File)
            Next
            lines.Add(String.Format("rects {0}, markers {1}, lights {2}{3}", d.Rects.Count, d.Markers.Count, d.Lights.Count, If(World.FadedOut, ", faded out", "")))
            Return String.Join(vbLf, lines)
        End Function

        ''' <summary>A control by INPUT_* name or number; -1 when unknown.</summary>
        Public Shared Function ControlIndex(name As String) As Integer
            Dim n As Integer
            If Integer.TryParse(name, n) Then Return n
            Dim pair = controlNames.Split(" "c).Select(Function(s) s.Split("="c)).FirstOrDefault(Function(s) String.Equals(s(0), name, StringComparison.OrdinalIgnoreCase))
            Return If(pair Is Nothing, -1, Integer.Parse(pair(1)))
        End Function

        Private Const controlNames As String =
            "INPUT_LOOK_LR=1 INPUT_LOOK_UD=2 INPUT_WEAPON_WHEEL_NEXT=14 INPUT_CHARACTER_WHEEL=19 INPUT_SPRINT=21 INPUT_JUMP=22 INPUT_ENTER=23 " &
            "INPUT_ATTACK=24 INPUT_AIM=25 INPUT_MOVE_LR=30 INPUT_MOVE_UD=31 INPUT_SELECT_WEAPON=37 INPUT_PICKUP=38 INPUT_COVER=44 INPUT_RELOAD=45 " &
            "INPUT_TALK=46 INPUT_CONTEXT=51 INPUT_DIVE=55 INPUT_VEH_MOVE_LEFT_ONLY=63 INPUT_VEH_MOVE_RIGHT_ONLY=64 INPUT_VEH_AIM=68 INPUT_VEH_ATTACK=69 " &
            "INPUT_VEH_ATTACK2=70 INPUT_VEH_ACCELERATE=71 INPUT_VEH_BRAKE=72 INPUT_VEH_EXIT=75 INPUT_VEH_HANDBRAKE=76 INPUT_VEH_NEXT_RADIO=81 " &
            "INPUT_VEH_PREV_RADIO=82 INPUT_VEH_RADIO_WHEEL=85 INPUT_VEH_HORN=86 INPUT_VEH_SUB_PITCH_DOWN_ONLY=128 INPUT_VEH_SUB_DESCEND=132 " &
            "INPUT_MELEE_ATTACK_LIGHT=140 INPUT_PARACHUTE_DEPLOY=144 INPUT_PARACHUTE_DETACH=145 INPUT_SELECT_WEAPON_UNARMED=157 " &
            "INPUT_SELECT_WEAPON_MELEE=158 INPUT_SELECT_WEAPON_HANDGUN=159 INPUT_SELECT_WEAPON_SHOTGUN=160 INPUT_SELECT_WEAPON_SMG=161 " &
            "INPUT_SELECT_WEAPON_AUTO_RIFLE=162 INPUT_SELECT_WEAPON_SNIPER=163 INPUT_SELECT_WEAPON_HEAVY=164 INPUT_SELECT_WEAPON_SPECIAL=165 " &
            "INPUT_CELLPHONE_UP=172 INPUT_CELLPHONE_DOWN=173 INPUT_CELLPHONE_LEFT=174 INPUT_CELLPHONE_RIGHT=175 INPUT_CELLPHONE_SELECT=176 " &
            "INPUT_CELLPHONE_CANCEL=177 INPUT_FRONTEND_PAUSE=199 INPUT_INTERACTION_MENU=244 INPUT_ATTACK2=257"

        ''' <summary>Runs one typed command; False (with a printed line) when it is not understood.</summary>
        Public Function Execute(line As String) As Boolean
            Dim p = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If p.Length = 0 Then Return True
            Dim num = Function(i As Integer) Single.Parse(p(i), CultureInfo.InvariantCulture)
            Dim onOff = Function(i As Integer) As Boolean
                            If p(i) = "on" OrElse p(i) = "off" Then Return p(i) = "on"
                            Throw New FormatException()
                        End Function
            Dim ok = True
            Try
                Select Case p(0).ToLowerInvariant()
                    Case "key" : Key(DirectCast([Enum].Parse(GetType(Keys), p(1), True), Keys))
                    Case "press"
                        Dim ms = Integer.Parse(p(2))
                        HoldNamed(p(1), True) : RunFrames(ms) : HoldNamed(p(1), False)
                    Case "hold" : HoldNamed(p(1), True)
                    Case "release" : HoldNamed(p(1), False)
                    Case "damage" : ok = DamageEntity(If(p.Length > 2, World.Data(Integer.Parse(p(2).TrimStart("#"c))), World.Player), Integer.Parse(p(1)))
                    Case "wait" : Run(Integer.Parse(p(1)))
                    Case "spawn" : ok = Spawn(p(1), p(2), New Vector3(num(3), num(4), num(5))) IsNot Nothing
                    Case "enter" : ok = Enter()
                    Case "exit" : ExitVehicle()
                    Case "aim" : Aim(New Vector3(num(1), num(2), num(3)))
                    Case "weapon" : ok = GiveWeapon(p(1))
                    Case "water" : SetWater(onOff(1))
                    Case "controller" : SetController(onOff(1))
                    Case "state" : State().Split(CChar(vbLf)).ToList().ForEach(AddressOf World.Print)
                    Case "screen" : Screen().Split(CChar(vbLf)).ToList().ForEach(AddressOf World.Print)
                    Case "quit" : Quitting = True
                    Case Else : ok = False
                End Select
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                ok = False
            End Try
            If Not ok Then World.Print("not done: " & line)
            Return ok
        End Function

        ''' <summary>Runs the world and executes commands read from input (on a reader thread) until quit or end of input.</summary>
        Public Sub RunCommands(input As IO.TextReader)
            Dim queue As New Concurrent.BlockingCollection(Of String)()
            Dim reader As New Threading.Thread(
                Sub()
                    Dim line = input.ReadLine()
                    While line IsNot Nothing
                        queue.Add(line)
                        line = input.ReadLine()
                    End While
                    queue.CompleteAdding()
                End Sub) With {.IsBackground = True}
            reader.Start()
            Do While Not Quitting AndAlso Not queue.IsCompleted
                Dim line As String = Nothing
                If queue.TryTake(line) Then Execute(line) Else RunFrames(0)
            Loop
        End Sub

        ''' <summary>mono GTA.exe &lt;script.dll&gt;, run in the game folder; commands on standard input.</summary>
        Public Shared Sub Main(args As String())
            Dim h As Host = Nothing
            Try
                If args.Length = 1 AndAlso IO.File.Exists(args(0)) Then h = New Host(args(0))
            Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is IO.IOException
            End Try
            If h Is Nothing OrElse h.Scripts.Count + h.Errors.Count = 0 Then
                Console.WriteLine("usage: mono GTA.exe <script.dll>  (run in the game folder; commands on standard input: key, press, hold, release, wait, spawn, enter, exit, aim, weapon, water, controller, damage, state, screen, quit)")
                Environment.ExitCode = 1
                Return
            End If
            h.Output.ForEach(AddressOf Console.WriteLine)
            h.World.Echo = True
            h.RunCommands(Console.In)
        End Sub
    End Class

End Namespace
