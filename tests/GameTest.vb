Imports System.IO
Imports System.Windows.Forms
Imports GTA.Math
Imports Hook
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests that drive the script: the game folder with no ini files left over, and the
''' script constructed and ticked by the stand-in host, as the hook does.
''' </summary>
Public MustInherit Class GameTest
    Implements IDisposable

    Protected Shared ReadOnly GameDir As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(GameTest).Assembly.Location), "../../../../game"))
    Protected ReadOnly Host As Host
    Protected ReadOnly W As WorldState

    Protected Sub New()
        Directory.SetCurrentDirectory(GameDir)
        For Each f In Directory.GetFiles(Path.Combine(GameDir, "scripts"), "*.ini")
            File.Delete(f)
        Next
        Host = New Host(GetType(GhostRider).Assembly.Location)
        W = Host.World
        Host.Run(100)
    End Sub

    ''' <summary>Key G: returns once the transformation (which waits inside the key handler) is over.</summary>
    Protected Sub Transform()
        Host.Key(Keys.G)
        Assert.Equal("g_m_y_lost_01", W.Player.Model.Name)
    End Sub

    Protected Function Ini(key As String) As String
        Return New CustomIniFile().ReadINI(key, "general", "")
    End Function

    ''' <summary>Runs until the condition holds or ms pass; returns whether it held.</summary>
    Protected Function RunUntil(condition As Func(Of Boolean), ms As Integer) As Boolean
        Dim until = Date.Now.AddMilliseconds(ms)
        While Not condition()
            If Date.Now > until Then Return False
            Host.Run(Host.FrameMs)
        End While
        Return True
    End Function

    ''' <summary>The looped effects still running that match.</summary>
    Protected Function LiveFx(where As Func(Of Effect, Boolean)) As List(Of Effect)
        Return W.LoopedEffects.Where(Function(e) Not e.Stopped AndAlso where(e)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.Empty(Host.Errors)
    End Sub
End Class
