Imports Xunit

Public Class StartTests
    Inherits GameTest

    <Fact>
    Public Sub LoadsWritesItsDefaultsAndTicksIdle()
        ' After 500 ms of ticks with no ini left, the script has written these defaults and the
        ' player is still untransformed.
        Host.Run(500)
        Assert.Equal("1", Ini("bEnabled"))
        Assert.Equal("1", Ini("attackMode"))
        Assert.Equal("N", Ini("ToggleOnKey"))
        Assert.Equal("G", Ini("key_mountRider"))
        Assert.Equal("player_zero", W.Player.Model.Name)
    End Sub
End Class
