Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives the menu request and the toggle key through the host, reading the drawn texts as the open
''' menu and the ini as the saved setting.
''' </summary>
Public Class MenuAndKeysTests
    Inherits GameTest

    Private Function MenuTexts() As List(Of String)
        Return W.Drawn.Texts.Select(Function(t) t.Text).ToList()
    End Function

    ''' <summary>Writes the menu request into the shared file, as another script does, and waits for the menu.</summary>
    Private Sub OpenMenu()
        ' The request key is menu in section display of scripts\menu.ini, with the value grv.
        File.WriteAllText(Path.Combine(GameDir, "scripts", "menu.ini"), "[display]" & vbCrLf & "menu=grv" & vbCrLf)
        Assert.True(RunUntil(Function() MenuTexts().Count > 0, 5000))
    End Sub

    <Fact>
    Public Sub MenuRequestOpensTheMenuWhoseItemsToggleAndClose()
        OpenMenu()
        Assert.Contains(MenuTexts(), Function(t) t.StartsWith("Ghost Rider"))
        Assert.Contains("Enabled: True", MenuTexts())
        Assert.Contains("Close", MenuTexts())
        ' The script empties the request after opening the menu, so the same request does not open
        ' it again.
        Assert.Equal("", New CustomIniFile(".\Scripts\menu.ini").ReadINI("menu", "display", "?"))
        ' Return on the first item writes bEnabled=0 at once; the redrawn caption follows on a
        ' later tick, hence RunUntil.
        Host.Key(Keys.Return)
        Assert.Equal("0", Ini("bEnabled"))
        Assert.True(RunUntil(Function() MenuTexts().Contains("Enabled: False"), 2000))
        ' Down then Return picks Close, which hides the menu and leaves the setting as the first
        ' item left it.
        Host.Key(Keys.Down)
        Host.Key(Keys.Return)
        Assert.True(RunUntil(Function() MenuTexts().Count = 0, 2000))
        Assert.Equal("0", Ini("bEnabled"))
    End Sub

    <Fact>
    Public Sub KeyNTogglesTheScriptAndTurnsTheRiderBack()
        ' While disabled, G does not transform. Enabling with N and then disabling while
        ' transformed turns the rider back to player_zero, and the menu then shows the disabled
        ' state.
        Host.Key(Keys.N)
        Assert.Equal("0", Ini("bEnabled"))
        Host.Key(Keys.G)
        Assert.Equal("player_zero", W.Player.Model.Name)
        Host.Key(Keys.N)
        Assert.Equal("1", Ini("bEnabled"))
        Transform()
        Host.Key(Keys.N)
        Assert.Equal("0", Ini("bEnabled"))
        Assert.Equal("player_zero", W.Player.Model.Name)
        OpenMenu()
        Assert.Contains("Enabled: False", MenuTexts())
    End Sub
End Class
