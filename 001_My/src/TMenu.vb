' Draws a scrolling list menu on the game screen and turns key presses into navigation or
' selection results for the calling script. The owner builds the list with addItem, opens it with
' showMenu, passes key presses to keyDown and calls menuTick every frame, since draw natives only
' show for the frame they are issued in. keyDown moves the shared index and mnScrollFirstItem, and
' menuTick reads both to pick which window of at most maxItensOnScreen items to draw and which row
' to highlight. getUserInp_Integer stamps userInputTimer so keyDown ignores keys for half a second
' after the on-screen keyboard closes.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Public Class TMenu

    ''' <summary>
    ''' What keyDown returns: navigate after a cursor move, the confirmed item's own answerMode on
    ''' Return or NumPad5, and none when the key was ignored or only closed the menu.
    ''' </summary>
    Enum menuResult As Integer
        navigate = 0
        selectItem = 1
        none = 2
    End Enum

    Public Class TMenuItem

        Public name, caption, value As String
        Public description As New List(Of String)
        ''' <summary>
        ''' keyDown hands this value back unchanged when the item is confirmed, so setting navigate
        ''' or none here makes confirming the item look like a move or an ignored key to the caller.
        ''' </summary>
        Public answerMode As menuResult = menuResult.selectItem
        Public obj As Object
        Public latestItemCreated As TMenuItem = Nothing

        Sub New(sName As String, sCaption As String)
            name = sName
            caption = sCaption
        End Sub

        ''' <summary>
        ''' The value is appended with no separator, e.g. caption "Speed: " and value "5" give
        ''' "Speed: 5".
        ''' </summary>
        Public Function getCaption() As String
            ' returns the full caption of the item (appends the value)
            If not value = "" then return caption & value else return caption
        End Function
    End Class

    Public itens As New List(Of TMenuItem)
    Public title As String
    ''' <summary>
    ''' Absolute position of the cursor in itens, not within the visible window; menuTick highlights
    ''' the visible row at position index - mnScrollFirstItem.
    ''' </summary>
    Public index As Short = 0
    Public menuDescription As New List(Of String)
    ''' <summary>
    ''' Row width as a fraction of screen width; menuTick derives its half-width offset rHB from it.
    ''' </summary>
    Public width As Double = 0.2
    Public bLoopList As Boolean = True
    ''' <summary>
    ''' Starts at construction time, so keyDown also ignores keys for the first 500 ms after the
    ''' menu is created.
    ''' </summary>
    Public userInputTimer As Date = Now
    Dim bNavigationInit As Boolean = True
    Public bMenuOn As Boolean = False
    Dim tTookMenuControl As Date = Now
    Dim bMPWasOn As Boolean = False
    ''' <summary>
    ''' Position in itens of the first drawn row; filterItem keeps positions from here up to
    ''' maxItensOnScreen - 1 further.
    ''' </summary>
    Private mnScrollFirstItem As Integer = 0
    Public maxItensOnScreen As Integer = 25

    Sub New(sTitle As String)
        title = sTitle
    End Sub

    ''' <summary>
    ''' Linear search returning the first item with that name, or Nothing; addItem refuses duplicate
    ''' non-empty names.
    ''' </summary>
    Public Function findItem(sName As String) As TMenuItem
        For Each i As TMenuItem In itens
            If i.name = sName Then Return i
        Next
        Return Nothing
    End Function

    Public latestItemCreated As TMenuItem = Nothing

    ' triggered when the user hits a key
    Public Function keyDown(e As Keys) As menuResult

        ' check user input timer
        If userInputInProgress() Then Return menuResult.none

        ' While the menu is hidden every key falls through to none.
        If bMenuOn Then

            ' move up on menu
            If e = Keys.Prior Or e = Keys.NumPad8 Or e = Keys.Up And bNavigationInit Then

                ' Example with 30 items, 25 rows, index 29 and scroll 5: each press lowers index
                ' alone until index reaches 5 (30 - 25), then each press also lowers the scroll by
                ' one.
                index -= 1

                ' scroll list down
                If index <= itens.Count - maxItensOnScreen And mnScrollFirstItem > 0 Then mnScrollFirstItem -= 1

                ' loop
                If index < 0 Then

                    ' Wrapping to the last item happens only when the whole list fits on screen; a
                    ' longer list stops at item 0 instead.
                    If bLoopList AndAlso itens.Count < maxItensOnScreen Then
                        index = itens.Count - 1
                    Else

                        If mnScrollFirstItem > 0 Then mnScrollFirstItem -= 1
                        index = 0

                    End If

                End If

                Return menuResult.navigate

                ' move down on menu
            ElseIf e = Keys.Next Or e = Keys.NumPad2 Or e = Keys.Down And bNavigationInit Then
                ' With 10 items, index 9 becomes 10, exceeds Min(9, 24) and wraps to 0. With 30
                ' items and index 24, the press gives index 25 and scroll 1, moving the window
                ' down one row.
                index += 1

                ' correct square positioning
                If index > System.Math.Min(itens.Count - 1, maxItensOnScreen - 1) Then

                    ' loop
                    If bLoopList AndAlso index < maxItensOnScreen - 1 Then
                        index = 0
                    Else

                        mnScrollFirstItem += 1

                        ' if reaches the last item, clean scroll and set back the cursor where it was
                        If mnScrollFirstItem > itens.Count - maxItensOnScreen Then
                            ' With 30 items, index 29 and scroll 5, a press gives index 30 and
                            ' scroll 6; this clamps scroll to 5 and index to 29, so the cursor
                            ' stays on the last item. With 24 items the same branch keeps index at
                            ' 23, so that list does not wrap.
                            mnScrollFirstItem = System.Math.Max(0, itens.Count - maxItensOnScreen)

                            If index > itens.Count - 1 Then index -= 1
                        End If

                    End If

                End If

                Return menuResult.navigate

            ElseIf e = Keys.Return Or e = Keys.NumPad5 Then
                ' An item named "close" hides the menu, but its answerMode is still returned to
                ' the caller. With no items there is nothing to select.
                If selectedItem() Is Nothing Then Return menuResult.none
                If selectedItem().name = "close" Then closeMenu()
                ' selectedItem just reset any out-of-range index to 0, so this lookup is in range.
                Return itens(index).answerMode
            ElseIf e = Keys.NumPad0 Then
                ' Hiding is enough; menuTick gives the game's controls back on its next call.
                closeMenu()
                Return menuResult.none
            End If

        End If

        Return menuResult.none
    End Function

    ''' <summary>
    ''' On an empty list it shows a subtitle and returns Nothing. An out-of-range index is reset to
    ''' 0 as a side effect, so the cursor jumps to the top.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If itens.Count = 0 Then
            GTA.UI.ShowSubtitle("No itens to show.")
            Return Nothing
        End If

        If index < 0 OrElse index > itens.Count - 1 Then index = 0 ' prevent errors

        Return itens(index)
    End Function

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    ''' <summary>
    ''' Position and size are the rectangle's centre and extent as screen fractions, as DRAW_RECT
    ''' takes them; an empty Color, the structure's default, becomes black.
    ''' </summary>
    Public Shared Sub drawRect(xPerc As Double, yPerc As Double, wPerc As Double, hPerc As Double, col As Color)
        If col = Nothing Then col = Color.Black
        Native.Function.Call(Hash.DRAW_RECT, xPerc, yPerc, wPerc, hPerc, col.R, col.G, col.B, col.A)
    End Sub

    ''' <summary>
    ''' Text is placed by its top-left corner unless centered, and an empty Color becomes white.
    ''' Every call sets all text properties again and then runs the begin, add and end natives, in
    ''' that order.
    ''' </summary>
    Public Shared Sub drawText(sText As String, xPerc As Double, yPerc As Double, Optional col As Color = Nothing, Optional centered As Boolean = False, Optional dropShadow As Boolean = True, Optional sizeCoef As Double = 0.3, Optional font As Short = 0)
        If col = Nothing Then col = Color.White

        ' SET_TEXT_FONT
        Native.Function.Call(Hash.SET_TEXT_FONT, font)

        ' SET_TEXT_SCALE (this native is broken, add 0.0 as first parameter)
        Native.Function.Call(Hash.SET_TEXT_SCALE, 0.0, sizeCoef)

        ' SET_TEXT_COLOUR
        Native.Function.Call(Hash.SET_TEXT_COLOUR, col.R, col.G, col.B, col.A)

        ' SET_TEXT_CENTRE (boolean)
        Native.Function.Call(Hash.SET_TEXT_CENTRE, centered)

        If dropShadow Then
            ' SET_TEXT_DROPSHADOW
            Native.Function.Call(CType(&H465C84BC39F1C351UL, Hash), 1, 1, 1, 1, 1)
        Else
            ' SET_TEXT_DROPSHADOW
            Native.Function.Call(CType(&H465C84BC39F1C351UL, Hash), 0, 0, 0, 0, 0)
        End If

        ' SET_TEXT_EDGE
        Native.Function.Call(Hash.SET_TEXT_EDGE, 0, 0, 0, 0, 0)

        ' BEGIN_TEXT_COMMAND_DISPLAY_TEXT
        Native.Function.Call(CType(&H25FBB336DF1804CBUL, Hash), "STRING")

        ' ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
        Native.Function.Call(CType(&H6C188BE134E074AAUL, Hash), sText)

        ' END_TEXT_COMMAND_DISPLAY_TEXT
        Native.Function.Call(CType(&HCD015E5BB0D96A57UL, Hash), xPerc, yPerc)

    End Sub

    ''' <summary>
    ''' While the menu is shown, every call disables the game's controls through THelper and redraws
    ''' everything; after closing, controls are re-enabled on the first call only. The empty Catch
    ''' swallows any exception thrown while drawing.
    ''' </summary>
    Public Sub menuTick()

        Try

            If bMenuOn Then
                THelper.toggleMenuControl(False)

                bMPWasOn = True

                'initial drawing point
                Dim iDrawPoint As Double = 0.015
                ' Each row or description line moves yStart down by 0.028, just over the 0.027 row
                ' height, leaving a small gap.
                Dim iDrawPoint_Y As Double = 0.028
                Dim yStart As Double = 0.025

                Dim iWidth As Double = width
                Dim iHeight As Double = 0.027

                ' height bar
                Dim rHB As Double = iWidth * 0.5 - 0.003
                ' rHB and rVB turn a left/top text position into the centre DRAW_RECT needs, minus
                ' a margin, so backgrounds start 0.003 left of and 0.002 above the text.
                Dim rVB As Double = iHeight * 0.5 - 0.002

                ' selected item
                Dim i_Target_Y As Double = yStart

                ' desc
                Dim i_ys As Double = yStart
                Dim i_xs As Double = iDrawPoint

                If DateAndTime.Now.Subtract(tTookMenuControl).TotalMilliseconds > 100 Then tTookMenuControl = Now

                ' Draw title
                If Not title = "" Then yStart += iDrawPoint_Y * 1.5

                Dim dItem As TMenuItem = Nothing

                ' draw each item
                Dim lItens As New List(Of TMenuItem)
                ' Position i in lItens is absolute position mnScrollFirstItem + i in itens.
                lItens.AddRange(itens.FindAll(AddressOf filterItem))
                For i As Short = 0 To lItens.Count - 1
                    Dim it As TMenuItem = lItens(i)

                    ' The selected row is only remembered here; its enlarged highlight is drawn
                    ' later, over neighbouring rows. With a title, 3 items and index 1, rows sit
                    ' at 0.067, 0.095 and 0.123, i_Target_Y is 0.095 and descriptions start at
                    ' 0.151.
                    If Not index - mnScrollFirstItem = i Then
                        drawRect(iDrawPoint + rHB, yStart + rVB, iWidth, iHeight, Color.FromArgb(150, 0, 0, 0)) ' make a shadow only
                        drawText(it.getCaption(), iDrawPoint, yStart, Nothing, False, True) ' draw the text
                    Else
                        dItem = lItens(i)
                        i_Target_Y = yStart
                    End If

                    yStart += iDrawPoint_Y

                Next

                ' Draw item description
                If dItem IsNot Nothing Then

                    ' desc
                    If dItem.description.Count > 0 Then

                        ' foreach description line
                        For Each s As String In dItem.description

                            ' draw background
                            drawRect(iDrawPoint + rHB, yStart + rVB, iWidth, iHeight * 0.7, Color.FromArgb(150, 0, 0, 0))

                            ' draw description
                            drawText(s, iDrawPoint, yStart, Color.White, False, True, 0.21)

                            yStart += iDrawPoint_Y

                        Next

                    End If

                End If

                ' draw menu desc
                If menuDescription.Count > 0 Then
                    ' Menu-wide lines follow the selected item's description lines in smaller
                    ' text, so they move down as that item gains lines.
                    For Each s As String In menuDescription
                        ' draw background
                        drawRect(iDrawPoint + rHB, yStart + rVB, iWidth, iHeight * 0.7, Color.FromArgb(150, 0, 0, 0))

                        ' draw description
                        drawText(s, iDrawPoint, yStart, Color.White, False, True, 0.21, 0)

                        yStart += iDrawPoint_Y
                    Next

                End If

                ' draw target item
                If dItem IsNot Nothing Then

                    ' Four stacked rectangles, largest first, frame the white row in black, light
                    ' blue and black again.
                    yStart = i_Target_Y

                    ' draw each item
                    drawRect(iDrawPoint + rHB, yStart + rVB, iWidth + 0.0085, iHeight + 0.017, Color.FromArgb(200, 0, 0, 0))
                    drawRect(iDrawPoint + rHB, yStart + rVB, iWidth + 0.005, iHeight + 0.01, Color.FromArgb(200, 25, 200, 255))
                    drawRect(iDrawPoint + rHB, yStart + rVB, iWidth + 0.0025, iHeight + 0.005, Color.FromArgb(200, 0, 0, 0))
                    drawRect(iDrawPoint + rHB, yStart + rVB, iWidth, iHeight, Color.FromArgb(200, 255, 255, 255))
                    ' dItem was found at index - mnScrollFirstItem, so index is in range and
                    ' selectedItem() returns that same item.
                    drawText(selectedItem().getCaption(), iDrawPoint, yStart, Color.Black, False, True) ' draw the text

                End If

                ' draw menu title
                If Not title = "" Then

                    ' The title uses the original top position i_ys and is drawn last, slightly
                    ' wider than the rows, over everything else.
                    drawRect(iDrawPoint + rHB, i_ys + rVB, iWidth * 1.045, iHeight * 1.55, Color.FromArgb(200, 0, 0, 0))
                    drawRect(iDrawPoint + rHB, i_ys + rVB, iWidth * 1.015, iHeight * 1.15, Color.FromArgb(200, 255, 255, 255))
                    drawText(title, i_xs - rHB * 0.02, i_ys - rVB * 0.3, Color.Black, False, True, 0.4)

                End If

            Else
                ' bMPWasOn limits the control hand-back to the first frame after closing rather
                ' than every frame.
                If bMPWasOn Then
                    bMPWasOn = False

                    THelper.toggleMenuControl(True)

                End If
            End If

        Catch
        End Try

    End Sub

    ' populate list with only visible itens
    Private Function filterItem(ByVal _mi As TMenuItem) As Boolean
        ' IndexOf finds the first matching reference, so an item object added twice is judged by
        ' its first position. With scroll 5 and 25 rows, positions 5 through 29 pass.
        Dim i As Integer = itens.IndexOf(_mi)

        If i >= mnScrollFirstItem AndAlso i < mnScrollFirstItem + maxItensOnScreen Then Return True

        Return False

    End Function

    ''' <summary>
    ''' The index parameter hides the cursor field of the same name: it is the insert position, and
    ''' a negative value appends; a value above the item count makes List.Insert throw. A duplicate
    ''' non-empty name returns Nothing and leaves latestItemCreated as Nothing, while empty names
    ''' are never checked, so many unnamed items can exist.
    ''' </summary>
    Public Function addItem(sName As String, sCaption As String, Optional sValue As String = "", Optional index As Integer = -1) As TMenuItem
        latestItemCreated = Nothing

        'check if already exists
        If sName <> "" Then
            For Each it As TMenuItem In itens
                If it.name = sName Then
                    'already have it
                    Return Nothing
                End If
            Next
        End If

        'create new item
        Dim mInfo As New TMenuItem(sName, sCaption)

        'add to list
        If index < 0 Then
            itens.Add(mInfo)
        Else
            itens.Insert(index, mInfo)
        End If

        latestItemCreated = mInfo

        'set latest value
        mInfo.value = sValue

        Return latestItemCreated
    End Function

    ''' <summary>
    ''' Asks for a number with the game's on-screen keyboard. Returns it, or current when the user
    ''' cancels or types no number. Keys are then ignored for a while (userInputInProgress).
    ''' </summary>
    Public Function getUserInp_Integer(current As Integer, caption As String, defaultText As String, maxLength As Integer) As Integer
        Native.Function.Call(Hash.DISPLAY_ONSCREEN_KEYBOARD, 0, "FMMC_KEY_TIP8", caption, defaultText, "", "", "", maxLength)
        Dim state As Integer = 0
        ' Blocks this script, yielding one frame per pass with Script.Wait(0), until the keyboard
        ' reports a non-zero state; only state 1 reads the typed result.
        While state = 0
            Script.Wait(0)
            state = Native.Function.Call(Of Integer)(Hash.UPDATE_ONSCREEN_KEYBOARD)
        End While
        ' Stamping here makes keyDown ignore keys for 500 ms, so the key that closed the keyboard
        ' does not also act on the menu.
        userInputTimer = Now
        Dim result As Integer
        ' Text that is not an integer, such as "12a", fails TryParse and also yields current.
        If state = 1 AndAlso Integer.TryParse(Native.Function.Call(Of String)(Hash.GET_ONSCREEN_KEYBOARD_RESULT), result) Then Return result
        Return current
    End Function

    Public Function userInputInProgress() As Boolean
        ' Keys are ignored for 500 ms after userInputTimer.
        Return DateAndTime.Now.Subtract(userInputTimer).TotalMilliseconds < 500
    End Function
End Class
