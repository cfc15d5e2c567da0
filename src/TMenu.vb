' Builds a paged on-screen list menu for a game script. Callers add items with addItem, and items
' spill onto a new page when one fills. Callers feed key presses into keyDown, which moves a
' cursor across items and pages, runs a type-ahead search and reports a menuResult. menuTick must
' be called repeatedly: while bMenuOn is set it turns controller buttons into keyDown calls,
' disables a set of game controls, and redraws the title, items, highlighted selection and
' description lines with drawRect and drawText. menuOnScreen is the page being shown and
' navigated, lastMenuOnScreenCreated is the page addItem fills, and Clear resets both to a single
' page.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports System.Drawing

Public Class TMenu


    ''' <summary>
    ''' The outcomes keyDown reports: navigate for any cursor or page move, the answerMode of the
    ''' item under the cursor when Enter is pressed, and none when the key was ignored.
    ''' </summary>
    Enum menuResult
        navigate
        selectItem
        none
    End Enum

    ''' <summary>
    ''' One menu entry. name is the lookup and duplicate key, caption plus value is what gets drawn,
    ''' and the description lines appear under the list only while this entry is selected.
    ''' </summary>
    Public Class TMenuItem
        Public name As String
        Public caption As String
        Public value As String
        Public description As New List(Of String)
        ''' <summary>
        ''' Returned as-is by keyDown when Enter is pressed on this item, so an item can be set to
        ''' report navigate or none instead of a selection.
        ''' </summary>
        Public answerMode As TMenu.menuResult = TMenu.menuResult.selectItem
        Public obj As Object ' user can set ref to objects
        Public latestItemCreated As TMenu.TMenuItem = Nothing

        Sub New(sName As String, sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' The value is appended with no separator, so caption "Speed: " and value "5" draw as
        ''' "Speed: 5"; an empty value leaves the caption alone.
        ''' </summary>
        Public Function getCaption() As String
            If value <> "" Then
                Return caption & value
            End If

            Return caption

        End Function

    End Class

    Public Class TMenuOnScreen
        Public sName As String
        Public itens As New List(Of TMenuItem)
        Public title As String
        Public index As Integer = 0
        Public menuDescription As New List(Of String)
        Public latestItemCreated As TMenuItem = Nothing
        Public timerAux As DateTime = Now ' timer expires after some miliseconds

        Sub New(sTitle As String)
            title = sTitle
        End Sub
    End Class


    ''' <summary>
    ''' Width of each row as a screen fraction; menuTick also derives the selection frame and title
    ''' box sizes from it.
    ''' </summary>
    Public width As Double = 0.2
    Public sMenuTitle As String = ""
    Public userInputTimer As DateTime = Now
    Public bSearchOnKeypress As Boolean = False ' Default
    Private sKeyPressSearch As String = ""
    Private tSearchTimer As DateTime = Now
    Public bUpDownSupport As Boolean = True ' Default is: use 2,8 keypad or arrows up/down to scroll the menu
    Private bTurnOffControlsAgain As Boolean = True
    Public bMenuOn As Boolean = False
    ''' <summary>
    ''' addItem opens a new page when the last page already holds one fewer than this, so with 25 a
    ''' page fills to 24 items before the next one starts.
    ''' </summary>
    Public maxItensOnScreen As Integer = 25
    ''' <summary>
    ''' Pages in display order; Clear always leaves exactly one, and page flips move menuOnScreen
    ''' along this list.
    ''' </summary>
    Private aModeMenus As New List(Of TMenuOnScreen)
    ''' <summary>
    ''' Page currently drawn and navigated; findItem, selectedItem and menuDescription all read this
    ''' one, not the page addItem is filling.
    ''' </summary>
    Public menuOnScreen As TMenuOnScreen = Nothing
    ''' <summary>
    ''' Page that addItem fills, which differs from menuOnScreen once items spill onto later pages.
    ''' </summary>
    Public lastMenuOnScreenCreated As TMenuOnScreen = Nothing
    Public bRestorePhone As Boolean = False ' to restore phone accessibility back on/off
    Public drawOffset_X As Double = 0 ' increase/decrease how far away from eye view to menu print
    Public drawOffset_Y As Double = 0
    Public bLoopList As Boolean = True ' list arrow up on last item goes to top item or stop on last item?

    ''' <summary>
    ''' Clear runs here so a page exists before any addItem, keyDown or menuTick call dereferences
    ''' menuOnScreen.
    ''' </summary>
    Sub New(sTitle As String)
        sMenuTitle = sTitle
        Clear()
    End Sub

    ''' <summary>
    ''' Searches only the page on screen, by exact name; an item that sits on another page gives
    ''' Nothing.
    ''' </summary>
    Public Function findItem(sName As String) As TMenuItem

        For Each i In menuOnScreen.itens
            If i.name = sName Then
                Return i
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' True for 200 ms after any getUserInp_ call began, so keyDown ignores keys in that window; a
    ''' prompt started at t=0 blocks keyDown until t=200 ms.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return Now.Subtract(userInputTimer).TotalMilliseconds < 200
    End Function

    ''' <summary>
    ''' The timer is stamped before the blocking prompt so userInputInProgress covers the moment it
    ''' returns. Text that does not parse as an Integer, such as "12a" or an empty answer, yields
    ''' iDefaultRes.
    ''' </summary>
    Public Function getUserInp_Integer(iDefaultRes As Integer, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Integer

        userInputTimer = Now

        If sTitle <> "" Then UI.ShowSubtitle(sTitle)
        Dim sRes As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim iResult As Integer
        If Integer.TryParse(sRes, iResult) Then
            Return iResult
        End If

        Return iDefaultRes

    End Function

    ''' <summary>
    ''' Same flow as getUserInp_Integer; Double.TryParse uses the current culture, so the decimal
    ''' separator accepted depends on system settings.
    ''' </summary>
    Public Function getUserInp_Float(fDefaultRes As Double, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As Double

        userInputTimer = Now

        If sTitle <> "" Then UI.ShowSubtitle(sTitle)
        Dim sRes As String = Game.GetUserInput(sDefault, iMaxchar)
        Dim fResult As Double
        If Double.TryParse(sRes, fResult) Then
            Return fResult
        End If

        Return fDefaultRes

    End Function

    ''' <summary>
    ''' Only an empty answer falls back to sDefaultRes; any non-empty text, even spaces, is returned
    ''' unchanged. The subtitle here stays for 5000 ms.
    ''' </summary>
    Public Function getUserInp_Str(sDefaultRes As String, Optional ByVal sTitle As String = "", Optional ByVal sDefault As String = "", Optional ByVal iMaxchar As Integer = 10) As String

        userInputTimer = Now

        If sTitle <> "" Then UI.ShowSubtitle(sTitle, 5000)
        Dim sResult As String = Game.GetUserInput(sDefault, iMaxchar)
        If sResult <> "" Then
            Return sResult
        End If

        Return sDefaultRes

    End Function

    ''' <summary>
    ''' Handles one key while the menu is open: type-ahead search first, then at most one navigation
    ''' or action branch. Nothing happens while the menu is closed or during the input cooldown.
    ''' </summary>
    Public Function keyDown(e As System.Windows.Forms.Keys) As menuResult

        If userInputInProgress() Then
            Return menuResult.none
        End If

        If bMenuOn Then


            If bSearchOnKeypress Then

                ' Keys values for A to Z and D0 to D9 equal the character codes of the upper-case
                ' letters and digits, so ChrW turns those keys into their characters; the buffer
                ' is then lower-cased to match captions without regard to case.
                Dim fChar As Char = ChrW(e)

                If Char.IsLetter(fChar) OrElse Char.IsNumber(fChar) Then
                    sKeyPressSearch &= fChar
                    Dim bFound As Boolean = False
                    sKeyPressSearch = sKeyPressSearch.ToLower

                    ' A caption starting with the typed text wins over one merely containing it,
                    ' so typing "ca" picks "Car list" before "Vehicle cars". The first match in
                    ' list order is taken, and only the page on screen is searched.
                    For Each i In menuOnScreen.itens
                        If i.caption.ToLower.IndexOf(sKeyPressSearch) = 0 Then ' if start with this char
                            menuOnScreen.index = menuOnScreen.itens.IndexOf(i)
                            bFound = True
                            Exit For
                        End If
                    Next

                    If Not bFound Then
                        For Each i In menuOnScreen.itens
                            If i.caption.ToLower.Contains(sKeyPressSearch) Then ' if contains this char
                                menuOnScreen.index = menuOnScreen.itens.IndexOf(i)
                                Exit For
                            End If
                        Next
                    End If

                    ' Stamps the latest keystroke; menuTick clears the buffer once more than 1000
                    ' ms pass without another.
                    tSearchTimer = Now

                ElseIf e = Keys.Back Then
                    If sKeyPressSearch.Length > 0 Then
                        sKeyPressSearch = sKeyPressSearch.Substring(0, sKeyPressSearch.Length - 1)
                    End If
                    tSearchTimer = Now
                End If

            End If

            ' The search branch does not return, so a key it handled is still compared with the
            ' navigation keys here. Moving above the first item hands over to the previous page,
            ' which lands on its last item.
            If e = Keys.PageUp OrElse e = Keys.NumPad8 OrElse (e = Keys.Up AndAlso bUpDownSupport) Then
                menuOnScreen.index -= 1
                If menuOnScreen.index < 0 Then
                    goPreviousSubMenu()
                End If
                Return menuResult.navigate
            ElseIf e = Keys.PageDown OrElse e = Keys.NumPad2 OrElse (e = Keys.Down AndAlso bUpDownSupport) Then
                ' Moving past the last item hands over to the next page, which starts at its first
                ' item.
                menuOnScreen.index += 1
                If menuOnScreen.index > (menuOnScreen.itens.Count - 1) Then
                    goNextSubMenu()
                End If
                Return menuResult.navigate
            ElseIf e = Keys.Enter OrElse e = Keys.NumPad5 Then
                ' An empty page has nothing to pick. A "close" item shuts the menu, but its
                ' answerMode is still returned so the caller sees the pick.
                If selectedItem() Is Nothing Then Return menuResult.none
                If selectedItem.name = "close" Then
                    closeMenu()
                End If
                Return menuOnScreen.itens(menuOnScreen.index).answerMode
            ElseIf e = Keys.Left OrElse e = Keys.NumPad4 Then
                goPreviousSubMenu()

            ElseIf e = Keys.Right OrElse e = Keys.NumPad6 Then
                goNextSubMenu()

            ElseIf e = Keys.NumPad0 Then
                closeMenu()

            End If

        End If

        Return menuResult.none

    End Function

    ''' <summary>
    ''' Moves to the previous page with the cursor on its last item. From the first page it wraps to
    ''' the last page when bLoopList is set; otherwise it stays and puts the cursor on item 0. With
    ''' three pages and looping, Up on page 0, item 0 ends on page 2's last item.
    ''' </summary>
    Private Sub goPreviousSubMenu()

        Dim iaux As Integer = aModeMenus.IndexOf(menuOnScreen)
        iaux -= 1

        If iaux < 0 Then
            If bLoopList Then
                iaux = aModeMenus.Count - 1 ' last
                menuOnScreen = aModeMenus(iaux)
                menuOnScreen.index = menuOnScreen.itens.Count - 1
            Else
                iaux = 0
                menuOnScreen.index = 0
            End If
        Else
            menuOnScreen = aModeMenus(iaux)
            menuOnScreen.index = menuOnScreen.itens.Count - 1
        End If

    End Sub

    ''' <summary>
    ''' Mirror of goPreviousSubMenu: the next page opens at item 0. Past the last page it wraps to
    ''' page 0 when looping, or otherwise stays with the cursor on the last item.
    ''' </summary>
    Private Sub goNextSubMenu()

        Dim iaux As Integer = aModeMenus.IndexOf(menuOnScreen)
        iaux += 1

        If iaux > aModeMenus.Count - 1 Then
            If bLoopList Then
                iaux = 0 ' first
                menuOnScreen = aModeMenus(iaux)
                menuOnScreen.index = 0
            Else
                iaux = aModeMenus.Count - 1
                menuOnScreen.index = menuOnScreen.itens.Count - 1
            End If
        Else
            menuOnScreen = aModeMenus(iaux)
            menuOnScreen.index = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns the item under the cursor on the page shown, first resetting an out-of-range index
    ''' to 0. An empty page shows a subtitle and returns Nothing.
    ''' </summary>
    Public Function selectedItem() As TMenuItem

        If menuOnScreen.itens.Count = 0 Then
            UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If

        If Not (menuOnScreen.index >= 0 AndAlso menuOnScreen.index <= (menuOnScreen.itens.Count - 1)) Then
            menuOnScreen.index = 0
        End If

        Return menuOnScreen.itens(menuOnScreen.index)

    End Function

    ''' <summary>
    ''' Only clears the flag; the next menuTick sees the menu off and restores the controls it
    ''' disabled.
    ''' </summary>
    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    ''' <summary>
    ''' Calls a native function with the player character before turning the menu on; drawing starts
    ''' on the next menuTick.
    ''' </summary>
    Public Sub showMenu()

        Native.Function.Call(CType(9857172108909181906UL, Hash), {Game.Player.Character, 0, 0})
        bMenuOn = True

    End Sub

    ''' <summary>
    ''' A Color compared with Nothing matches its default value, so an unset colour draws black. The
    ''' position, the size and the RGBA channels all go to one native call.
    ''' </summary>
    Public Shared Sub drawRect(xPerc As Double, yPerc As Double, wPerc As Double, hPerc As Double, col As Color)

        If col = Nothing Then
            col = Color.Black
        End If

        Native.Function.Call(CType(4206795403398567152UL, Hash), {xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A})

    End Sub

    ''' <summary>
    ''' An unset colour falls back to white. Font, scale, colour, centring and shadow are each
    ''' passed to their own native call, then the string and the x,y position go to the final calls;
    ''' menuTick calls this again for every row on every tick.
    ''' </summary>
    Public Shared Sub drawText(sText As String, xPerc As Double, yPerc As Double, Optional col As Color = Nothing, Optional centered As Boolean = False, Optional dropShadow As Boolean = True, Optional sizeCoef As Double = 0.3, Optional font As Short = 0)

        If col = Nothing Then
            col = Color.White
        End If

        Native.Function.Call(CType(7412968334783068634UL, Hash), {font})
        Native.Function.Call(CType(560759698880214217UL, Hash), {0.0, sizeCoef})
        Native.Function.Call(CType(13721100270610396226UL, Hash), {col.R, col.G, col.B, col.A})
        Native.Function.Call(CType(13848372864960272523UL, Hash), {centered})

        If dropShadow Then
            Native.Function.Call(CType(5070073224473199441UL, Hash), {1, 1, 1, 1, 1})
        Else
            Native.Function.Call(CType(5070073224473199441UL, Hash), {0, 0, 0, 0, 0})
        End If

        Native.Function.Call(CType(4906112297440653222UL, Hash), {0, 0, 0, 0, 0})
        Native.Function.Call(CType(2736978246810207435UL, Hash), {"STRING"})
        Native.Function.Call(CType(7789129354908300458UL, Hash), {sText})
        Native.Function.Call(CType(14772192000654010967UL, Hash), {xPerc, yPerc})

    End Sub

    ''' <summary>
    ''' Drops every page and item and starts over with one empty page titled sMenuTitle, which
    ''' becomes both the page shown and the page addItem fills.
    ''' </summary>
    Sub Clear()

        menuOnScreen = New TMenuOnScreen(sMenuTitle)
        lastMenuOnScreenCreated = menuOnScreen
        aModeMenus.Clear()
        aModeMenus.Add(menuOnScreen)

    End Sub

    ''' <summary>
    ''' While open, feeds controller buttons into keyDown, suppresses game controls and redraws the
    ''' menu; while closed, restores those controls once. Any exception is swallowed, so a failing
    ''' tick does not reach the caller.
    ''' </summary>
    Public Sub menuTick()

        Try


            If bMenuOn Then

                If THelper.usingController() Then
                    ' Controller buttons are translated into the keyboard keys keyDown expects.
                    ' keyDown's result is discarded here, so the caller gets no menuResult for
                    ' controller selections.
                    If THelper.isButtonJustPressed(THelper.controls.INPUT_CELLPHONE_DOWN) Then
                        keyDown(Keys.Down)
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_CELLPHONE_UP) Then
                        keyDown(Keys.Up)
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_WEAPON_WHEEL_NEXT) Then
                        keyDown(Keys.Enter)
                    End If
                End If

                If bSearchOnKeypress Then
                    ' Set on each tick that disables controls, so the closed branch knows to
                    ' re-enable them once.
                    bTurnOffControlsAgain = True
                    THelper.toggleControl(THelper.controls.INPUT_COVER, False)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, False)
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, False)
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, False)
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, False)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, False)
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, False)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, False)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, False)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, False)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, False)

                End If

                ' The typed buffer is shown briefly on each tick and cleared once its last
                ' keystroke is over 1000 ms old.
                If bSearchOnKeypress AndAlso sKeyPressSearch <> "" Then
                    UI.ShowSubtitle(sKeyPressSearch, 100)
                    Dim tSearchDiff As TimeSpan = Now.Subtract(tSearchTimer)
                    If tSearchDiff.TotalMilliseconds > 1000 Then ' more than 1 second cleans | the search keys
                        sKeyPressSearch = ""
                    End If
                End If

                THelper.toggleMenuControl(Not bUpDownSupport) ' up/down support is enabled/disabled control is added/removed
                ' Marks that toggleMenuControl was changed, so the closed branch resets it once
                ' with True.
                bRestorePhone = True

                Dim tDiff As TimeSpan = Now.Subtract(menuOnScreen.timerAux)

                If tDiff.TotalMilliseconds > 100 Then
                    menuOnScreen.timerAux = Now ' it enters each 100 milliseconds
                End If

                ' Layout works in screen fractions. Rows are lineH apart starting at yOff, and
                ' each rectangle is placed at xOff plus recCenterX and yOff plus recCenterY, about
                ' half of rW and rH. With width 0.2 and no offsets, a row rectangle sits at x
                ' 0.112 (0.015 + 0.097) and the first row at y 0.0365 (0.025 + 0.0115).
                Dim xOff As Double = 0.015 + drawOffset_X
                Dim lineH As Double = 0.028
                Dim yOff As Double = 0.025 + drawOffset_Y
                Dim rW As Double = width
                Dim rH As Double = 0.027
                Dim recCenterX As Double = rW * 0.5 - 0.003
                Dim recCenterY As Double = rH * 0.5 - 0.002

                ' yTemp and xTemp keep the top-left corner for the title, which is drawn last;
                ' yAUX will hold the selected row's y.
                Dim yAUX As Double = yOff
                Dim yTemp As Double = yOff
                Dim xTemp As Double = xOff

                ' is title present?
                If menuOnScreen.title <> "" Then
                    ' A title reserves one and a half rows above the list.
                    yOff += (lineH * 1.5)
                End If

                Dim selecItem As TMenuItem = Nothing
                Dim index As Integer = aModeMenus.IndexOf(menuOnScreen)
                ' AndAlso binds tighter than OrElse, so the arrow rows show when looping with more
                ' than one page, or on any middle page; without looping, the first and last pages
                ' show none.
                Dim bShowArrowsText As Boolean = bLoopList AndAlso aModeMenus.Count > 1 OrElse (index > 0 AndAlso index < (aModeMenus.Count - 1))

                If bShowArrowsText Then
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW, rH, color.FromArgb(150, 0, 0, 0))
                    drawText("<<<", xOff, yOff)
                    yOff += lineH
                End If

                For i = 0 To menuOnScreen.itens.Count - 1

                    Dim item As TMenuItem = menuOnScreen.itens(CShort(i))

                    ' The selected row is skipped here and drawn last, after the descriptions, so
                    ' its wider frame lies on top of the neighbouring rows.
                    If Not menuOnScreen.index = i Then
                        drawRect(xOff + recCenterX, yOff + recCenterY, rW, rH, color.FromArgb(150, 0, 0, 0))
                        drawText(item.getCaption, xOff, yOff)
                    Else
                        selecItem = menuOnScreen.itens(CShort(i))
                        yAUX = yOff
                    End If

                    yOff += lineH

                Next

                If bShowArrowsText Then
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW, rH, color.FromArgb(150, 0, 0, 0))
                    drawText(">>>", xOff, yOff)
                    yOff += lineH
                End If

                If Not selecItem Is Nothing Then

                    ' The selected item's description lines go below the list with smaller text
                    ' and shorter rows, followed by the current page's own description lines.
                    If selecItem.description.Count > 0 Then

                        For Each sdesc In selecItem.description
                            drawRect(xOff + recCenterX, yOff + recCenterY, rW, (rH * 0.7), color.FromArgb(150, 0, 0, 0))
                            drawText(sdesc, xOff, yOff, color.White, False, True, 0.21)
                            yOff += lineH
                        Next

                    End If

                End If

                ' Me.menuDescription calls the function below, so these lines come from the page
                ' shown rather than from a list shared by all pages.
                If Me.menuDescription.Count > 0 Then

                    For Each sdesc In Me.menuDescription
                        drawRect(xOff + recCenterX, yOff + recCenterY, rW, (rH * 0.7), color.FromArgb(150, 0, 0, 0))
                        drawText(sdesc, xOff, yOff, color.White, False, True, 0.21)
                        yOff += lineH
                    Next

                End If

                If Not selecItem Is Nothing Then

                    ' Returns to the selected row's stored y. The four rectangles shrink from
                    ' outside in, leaving black, blue, black and white bands with black text on
                    ' the white.
                    yOff = yAUX

                    ' draw selecionado
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW + 0.0085, rH + 0.017, color.FromArgb(200, 0, 0, 0))
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW + 0.005, rH + 0.01, color.FromArgb(200, 25, 200, 255))
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW + 0.0025, rH + 0.005, color.FromArgb(200, 0, 0, 0))
                    drawRect(xOff + recCenterX, yOff + recCenterY, rW, rH, color.FromArgb(200, 255, 255, 255))
                    drawText(Me.selectedItem.getCaption, xOff, yOff, color.Black, False, True, 0.3)

                End If

                ' Drawn last at the original top-left, in the space reserved earlier: a black
                ' outline behind a white box with black text.
                If menuOnScreen.title <> "" Then
                    drawRect(xOff + recCenterX, yTemp + recCenterY, rW * 1.045, rH * 1.55, color.FromArgb(200, 0, 0, 0))
                    drawRect(xOff + recCenterX, yTemp + recCenterY, rW * 1.015, rH * 1.15, color.FromArgb(200, 255, 255, 255))
                    drawText(menuOnScreen.title, xTemp - (recCenterX * 0.02), yTemp - (recCenterY * 0.3), color.Black, False, True, 0.4)
                End If

            Else

                ' Runs once after the menu closes, giving toggleMenuControl back its True state.
                If bRestorePhone Then
                    bRestorePhone = False
                    THelper.toggleMenuControl(True)
                End If


                ' bTurnOffControlsAgain starts True, so the first closed tick re-enables these
                ' controls even if search mode never ran.
                If bTurnOffControlsAgain Then

                    THelper.toggleControl(THelper.controls.INPUT_COVER, True)
                    THelper.toggleControl(THelper.controls.INPUT_TALK, True)
                    THelper.toggleControl(THelper.controls.INPUT_PICKUP, True)
                    THelper.toggleControl(THelper.controls.INPUT_RELOAD, True)
                    THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, True)
                    THelper.toggleControl(THelper.controls.INPUT_ENTER, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_EXIT, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DEPLOY, True)
                    THelper.toggleControl(THelper.controls.INPUT_PARACHUTE_DETACH, True)
                    THelper.toggleControl(THelper.controls.INPUT_FRONTEND_PAUSE, True)
                    THelper.toggleControl(THelper.controls.INPUT_INTERACTION_MENU, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_PREV_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_NEXT_RADIO, True)
                    THelper.toggleControl(THelper.controls.INPUT_VEH_RADIO_WHEEL, True)
                    THelper.toggleControl(THelper.controls.INPUT_CONTEXT, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_AUTO_RIFLE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HANDGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_HEAVY, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_MELEE, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SHOTGUN, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SMG, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SNIPER, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_SPECIAL, True)
                    THelper.toggleControl(THelper.controls.INPUT_SELECT_WEAPON_UNARMED, True)

                    bTurnOffControlsAgain = False

                End If


            End If

        Catch
        End Try

    End Sub

    ' determines where the new item was added, if a new sub-menu was created, etc.
    Public Function addItem(sName As String, sCaption As String, Optional sValue As String = "", Optional index As Integer = -1) As TMenuItem

        ' Pages fill in order, and the test is an exact equality, so a new page opens at the
        ' moment the last page reaches maxItensOnScreen - 1 items.
        If lastMenuOnScreenCreated.itens.Count + 1 = maxItensOnScreen Then
            lastMenuOnScreenCreated = New TMenuOnScreen(sMenuTitle)
            aModeMenus.Add(lastMenuOnScreenCreated)
        End If

        lastMenuOnScreenCreated.latestItemCreated = Nothing

        ' Names are checked only against the page being filled. An empty name skips the check, and
        ' a duplicate returns Nothing without adding anything.
        If sName <> "" Then
            For Each i In lastMenuOnScreenCreated.itens
                If i.name = sName Then
                    Return Nothing ' must have unic name
                End If
            Next
        End If

        Dim item As New TMenuItem(sName, sCaption)
        ' With the fill page's cursor at 0 the item is appended; otherwise it is inserted at the
        ' cursor, ahead of the item there.
        If lastMenuOnScreenCreated.index = 0 Then
            lastMenuOnScreenCreated.itens.Add(item)
        Else
            lastMenuOnScreenCreated.itens.Insert(lastMenuOnScreenCreated.index, item)
        End If

        lastMenuOnScreenCreated.latestItemCreated = item
        item.value = sValue
        Return lastMenuOnScreenCreated.latestItemCreated

    End Function

    ''' <summary>
    ''' Returns the live list of the page on screen, so lines added through it belong to that page
    ''' and are drawn under its items.
    ''' </summary>
    Public Function menuDescription() As List(Of String)
        Return menuOnScreen.menuDescription
    End Function

End Class
