Imports System.IO
Imports System.Windows.Forms
Imports Hook
Imports Xunit

''' <summary>
''' Tests the ini helpers and the menu class directly, without the host. Each test gets its own
''' temporary ini file and a fresh WorldState made current.
''' </summary>
Public Class IniAndMenuRulesTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so a new GUID per instance gives each test an
    ''' empty file of its own that no other test touches.
    ''' </summary>
    Private ReadOnly file As String = Path.Combine(Path.GetTempPath(), "rules-" & Guid.NewGuid().ToString("N") & ".ini")
    Private ReadOnly ini As New CustomIniFile(file)
    Private ReadOnly W As New WorldState()

    Public Sub New()
        ' Set before any menu is made, so the subtitle the menu shows is recorded in this test's
        ' W, which the paging test counts.
        WorldState.Current = W
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The file only exists if a test wrote to it; it is removed after each test.
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub MissingKeysGiveTheDefaultWrittenOnlyWhenAsked()
        ' Without the last argument the getters store the default, so the raw ReadINI afterwards
        ' finds it; the int default 7 comes back as the text "7".
        Assert.Equal("on", ini.settingsGetString("s", "general", "on"))
        Assert.Equal("on", ini.ReadINI("s", "general", "?"))
        Assert.Equal(7, ini.settingsGetInt32("i", "general", 7))
        Assert.Equal("7", ini.ReadINI("i", "general", "?"))
        ' Passing False returns the default without storing it, for int, key, string and double
        ' alike; the raw reads of j and k therefore fall back to "?".
        Assert.Equal(8, ini.settingsGetInt32("j", "general", 8, False))
        Assert.Equal(Keys.F5, ini.settingsGetKey("k", "general", Keys.F5, False))
        Assert.Equal("off", ini.settingsGetString("l", "general", "off", False))
        Assert.Equal(2.5, ini.settingsGetDouble("m", "general", 2.5, False))
        Assert.Equal("?", ini.ReadINI("j", "general", "?"))
        Assert.Equal("?", ini.ReadINI("k", "general", "?"))
    End Sub

    <Fact>
    Public Sub StoredValuesAreReadOrGiveTheDefault()
        ini.WriteINI("comma", "general", "1,5")
        ini.WriteINI("dot", "general", "1.5")
        ini.WriteINI("word", "general", "abc")
        ' A comma and a dot both parse as 1.5, and a text that is no number gives the default 2.
        Assert.Equal(1.5, ini.settingsGetDouble("comma", "general", 0))
        Assert.Equal(1.5, ini.settingsGetDouble("dot", "general", 0))
        Assert.Equal(2.0, ini.settingsGetDouble("word", "general", 2))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under German culture the comma is the decimal separator, so these reads show the parse
        ' does not follow the thread culture; Finally puts the culture back for the tests that
        ' follow.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(1.5, ini.settingsGetDouble("comma", "general", 0))
            Assert.Equal(1.5, ini.settingsGetDouble("dot", "general", 0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ini.WriteINI("key", "general", "F7")
        ' A key name parses to its Keys value, and an unparsable text gives the default N.
        Assert.Equal(Keys.F7, ini.settingsGetKey("key", "general", Keys.N))
        Assert.Equal(Keys.N, ini.settingsGetKey("word", "general", Keys.N))
        ini.WriteINI("int", "general", "42")
        Assert.Equal(42, ini.settingsGetInt32("int", "general", 3))
        ' "1.5" is no integer, so the int getter gives the default 3 rather than a rounded value.
        Assert.Equal(3, ini.settingsGetInt32("dot", "general", 3))
        ' Booleans are stored as "1" and "0".
        ini.WriteINIBool("yes", "general", True)
        ini.WriteINIBool("no", "general", False)
        Assert.Equal("1", ini.ReadINI("yes", "general", "?"))
        Assert.Equal("0", ini.ReadINI("no", "general", "?"))
    End Sub

    ''' <summary>An open menu with these captions (names in lower case).</summary>
    Private Shared Function NewMenu(ParamArray captions As String()) As TMenu
        Dim m As New TMenu("title")
        Add(m, captions)
        m.showMenu()
        Threading.Thread.Sleep(250) ' a new menu takes no keys for 200 ms
        Return m
    End Function

    Private Shared Sub Add(m As TMenu, captions As IEnumerable(Of String))
        For Each c In captions
            ' The name is the lower-cased caption, which Press and findItem match against.
            m.addItem(c.ToLower(), c)
        Next
    End Sub

    ''' <summary>The keys, then the name of the selected item.</summary>
    Private Shared Function Press(m As TMenu, ParamArray keys As Keys()) As String
        For Each k In keys
            ' keyDown is called directly, so keys reach the menu without the host or the game
            ' loop.
            m.keyDown(k)
        Next
        Return m.selectedItem().name
    End Function

    <Fact>
    Public Sub PagesHold24ItemsAndTheEndsWrapOrStop()
        Dim m = NewMenu()
        ' An empty open menu has no selection, Enter on it returns none, and opening it shows one
        ' subtitle.
        Assert.Null(m.selectedItem())
        Assert.Single(W.Subtitles)
        Assert.Equal(TMenu.menuResult.none, m.keyDown(Keys.Enter))
        ' 25 items, one more than a page of 24, so item25 sits alone on the second page.
        Add(m, Enumerable.Range(1, 25).Select(Function(i) "Item" & i))
        ' A name already present is refused: addItem returns Nothing.
        Assert.Null(m.addItem("item25", "Again"))
        ' 24 Downs from item1 land on item25 on page two, where findItem gives Nothing for item24
        ' on the first page.
        Assert.Equal("item25", Press(m, Enumerable.Repeat(Keys.Down, 24).ToArray()))
        Assert.Null(m.findItem("item24"))
        Assert.Equal("item24", Press(m, Keys.Up))
        ' Looping is on at first: Down from item25 wraps to item1, and Up from item1 wraps back to
        ' item25.
        Assert.Equal("item1", Press(m, Keys.Down, Keys.Down))
        Assert.Equal("item25", Press(m, Keys.Up))
        ' With looping off the ends stop: Down on the last item stays, and 30 Ups stop at item1.
        m.bLoopList = False
        Assert.Equal("item25", Press(m, Keys.Down))
        Assert.Equal("item1", Press(m, Enumerable.Repeat(Keys.Up, 30).ToArray()))
    End Sub

    <Fact>
    Public Sub KeySearchPrefersAPrefixThenAContainedText()
        ' With search off, A leaves "close" selected. With it on, "a" is no prefix, so the first
        ' caption containing it ("tabs") wins. "as" is no prefix either, and "bass" is the first
        ' containing it. Two Backs empty the search and "b" is a prefix of "bass". Then "base"
        ' matches its prefix, and "basez" matches nothing, so the selection stays.
        Dim m = NewMenu("Close", "Tabs", "Bass", "Base")
        Assert.Equal("close", Press(m, Keys.A))
        m.bSearchOnKeypress = True
        Assert.Equal("tabs", Press(m, Keys.A))
        Assert.Equal("bass", Press(m, Keys.S))
        Assert.Equal("bass", Press(m, Keys.Back, Keys.Back, Keys.B))
        Assert.Equal("base", Press(m, Keys.A, Keys.S, Keys.E))
        Assert.Equal("base", Press(m, Keys.Z))
    End Sub
End Class
