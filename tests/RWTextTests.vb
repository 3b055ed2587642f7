''' <summary>
''' Drives RWText on a shown form and checks the text, selection, focus, menu, IME state and colour
''' that result. Keys go through the box's own key handlers, messages go through its WndProc, and
''' clipboard text comes from another X client. Each test runs inside the Using block around
''' ShowForm, so the form is disposed afterwards.
''' </summary>
Public Class RWTextTests

    '
    ' Masked typing
    '
    <Fact>
    Public Sub MaskConsumesRefusedKeysAndTakesTheRest()
        Dim box As New RWText With {.Format = "9"}
        Using ShowForm(box)
            ' The refused key comes back with Handled set. The Press that follows shows that the
            ' digits still get through.
            Dim refused As KeyPressEventArgs = Key(box, Keys.A, "a"c)
            Press(box, "1a2")
            Assert.True(refused.Handled)
            Assert.Equal("12", box.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Each row gives a format, the characters typed and the text expected. "9" turns full-width １
    ''' into 1 and drops x, "A" uppercases and narrows Ｃ, and "K" turns ガ into the two half-width
    ''' characters ｶﾞ and drops the digit.
    ''' </summary>
    <Theory>
    <InlineData("9", "１x2", "12")>
    <InlineData("A", "abＣ", "ABC")>
    <InlineData("Aa", "bB", "bB")>
    <InlineData("a", "AB", "ab")>
    <InlineData("K", "ガあ1", "ｶﾞｱ")>
    <InlineData("Ｚ", "a1", "ａ１")>
    <InlineData("AＺ", "aＢ", "AＢ")>
    <InlineData("X9", "x", "x")>
    Public Sub MaskConvertsWhatItAccepts(ByVal format As String, ByVal typed As String, ByVal expected As String)
        Dim box As New RWText With {.Format = format}
        Using ShowForm(box)
            Press(box, typed)
            Assert.Equal(expected, box.Text)
        End Using
    End Sub

    '
    ' Spaces
    '
    <Theory>
    <InlineData(True, "A b C")>
    <InlineData(False, "AbC")>
    Public Sub AllowSpaceLetsSpacesInOrRefusesThem(ByVal allow As Boolean, ByVal expected As String)
        ' With MaxLength 5, the allowed case takes A, a space, b, the full-width space as a
        ' half-width one, and C. The trailing space then finds the box full. When spaces are
        ' refused, both kinds are dropped, leaving "AbC".
        Dim box As New RWText With {.Format = "H", .AllowSpace = allow, .MaxLength = 5}
        Using ShowForm(box)
            Press(box, "A b　C ")
            Assert.Equal(expected, box.Text)
        End Using
    End Sub

    '
    ' Length limit
    '
    <Fact>
    Public Sub TypingPastMaxLengthIsRefused()
        Dim box As New RWText With {.MaxLength = 3}
        Using ShowForm(box)
            Press(box, "abc")
            Assert.True(Key(box, Keys.D, "d"c).Handled)
            Assert.Equal("abc", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ByteLimitRefusesACharacterThatWouldCrossIt()
        ' Counted in bytes, full-width ア takes 2 of the 3. イ would make 4 and is refused, while
        ' half-width ｳ brings the total to exactly 3.
        Dim box As New RWText With {.LengthAsByte = True, .MaxLength = 3}
        Using ShowForm(box)
            Press(box, "アイｳ")
            Assert.Equal("アｳ", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TextOverTheLimitIsCutAndNewLimitsRecutIt()
        Dim box As New RWText With {.MaxLength = 5}
        Dim raised As New List(Of String)
        AddHandler box.TextChanged, Sub() raised.Add(box.Text)
        Using ShowForm(box)
            ' Set through TextBox's Text, the value is still cut to five, and TextChanged fires
            ' only once, with the cut text.
            CType(box, TextBox).Text = "abcdefg"
            Assert.Equal("abcde", box.Text)
            Assert.Equal({"abcde"}, raised)
            box.MaxLength = 4
            Assert.Equal("abcd", box.Text)
            ' A MaxLength of 0 lifts the limit, so all 120 characters stay.
            box.MaxLength = 0
            box.Text = New String("x"c, 120)
            Assert.Equal(120, box.TextLength)
        End Using
    End Sub

    '
    ' Text and Format set in code
    '
    <Fact>
    Public Sub TextAndFormatSetInCodeGoThroughMaskAndLimit()
        Dim box As New RWText With {.MaxLength = 5, .Format = "9"}
        Using ShowForm(box)
            ' The mask drops "a", and the limit cuts the six digits left to five.
            box.Text = "1a23456"
            Assert.Equal("12345", box.Text)
            box.Format = ""
            Assert.Equal("12345", box.Text)
            ' Each new format is reapplied to the existing text. Clearing the format keeps the
            ' digits, while "A" accepts none of them and empties the box.
            box.Format = "A"
            Assert.Equal("", box.Text)
        End Using
    End Sub

    '
    ' Clipboard keys
    '
    <Fact>
    Public Sub ClipboardKeysCopyCutPasteAndSelectAll()
        Dim box As New RWText
        Using ShowForm(box)
            box.Text = "123"
            box.Select(0, 0)
            ' Each key is sent with the control character it produces, for example Ctrl+A with
            ' character 1.
            Key(box, Keys.Control Or Keys.A, ChrW(1))
            Assert.Equal(3, box.SelectionLength)
            Key(box, Keys.Control Or Keys.C, ChrW(3))
            Assert.Equal("123", Clipboard.GetText())
            box.Select(1, 1)
            Key(box, Keys.Control Or Keys.X, ChrW(24))
            Assert.Equal({"13", "2"}, {box.Text, Clipboard.GetText()})
            Key(box, Keys.Escape, ChrW(27))
            Assert.Equal("13", box.Text)
            box.Format = "9"
            ' After the format becomes "9", the pasted text replaces "13" and loses its letter,
            ' giving "45".
            CopyFromOtherProgram("4a5")
            Key(box, Keys.Control Or Keys.V, ChrW(22))
            Assert.Equal("45", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PasteMovesPastTwoCharacterConversions()
        Dim box As New RWText With {.Format = "K", .LengthAsByte = True, .MaxLength = 5, .Text = "ｴ"}
        Using ShowForm(box)
            box.Select(0, 0)
            ' The digits are refused and ガ becomes the two characters ｶﾞ. That puts four
            ' characters and four bytes before ｴ, filling the 5-byte limit.
            CopyFromOtherProgram("ガ1ｱ1イ")
            Key(box, Keys.Control Or Keys.V, ChrW(22))
            Assert.Equal("ｶﾞｱｲｴ", box.Text)
            ' The caret lands after the four inserted characters, counting ｶﾞ as two even though
            ' it came from one pasted character.
            Assert.Equal(4, box.SelectionStart)
        End Using
    End Sub

    '
    ' Context menu
    '
    Private Shared Function RightClick(ByVal box As RWText) As Boolean
        Dim pt As Point = box.PointToScreen(New Point(5, 5))
        ' &H7B is WM_CONTEXTMENU. Its lParam packs the screen point with Y in the high word and X
        ' in the low word.
        Deliver(box, &H7B, box.Handle, New IntPtr((pt.Y << 16) Or pt.X))
        Return box.ContextMenuStrip.Visible
    End Function

    ''' <summary>Raises ItemClicked as a click on the item does (Mono's PerformClick does not).</summary>
    Private Shared Sub ClickItem(ByVal box As RWText, ByVal index As Integer)
        Dim menu As ContextMenuStrip = box.ContextMenuStrip
        ' Calls ToolStrip's protected OnItemClicked by reflection, then closes the menu that the
        ' right click left open.
        GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(menu, New Object() {New ToolStripItemClickedEventArgs(menu.Items(index))})
        menu.Close()
    End Sub

    <Fact>
    Public Sub ContextMenuOpensWithItemsForTheStateAndActs()
        Dim box As New RWText With {.Format = "9", .ShowContextMenu = True}
        Using ShowForm(box)
            CopyFromOtherProgram("7b8")
            Assert.True(RightClick(box))
            Dim items = box.ContextMenuStrip.Items
            ' Item 4 is not checked. With an empty box, no selection and text on the clipboard,
            ' only item 2 is expected to be enabled.
            Assert.Equal({False, False, True, False, False}, {items(0).Enabled, items(1).Enabled, items(2).Enabled, items(3).Enabled, items(5).Enabled})
            ' Item 2 pastes "7b8" through the digit mask, giving "78".
            ClickItem(box, 2)
            Assert.Equal("78", box.Text)
            box.Select(0, 1)
            Assert.True(RightClick(box))
            Assert.Equal({True, True, True, True, True}, {items(0).Enabled, items(1).Enabled, items(2).Enabled, items(3).Enabled, items(5).Enabled})
            ' With "7" selected, every checked item is enabled, and item 3 removes the selection,
            ' leaving "8".
            ClickItem(box, 3)
            Assert.Equal("8", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub NoMenuOpensWithoutShowContextMenu()
        Dim box As New RWText
        ' The menu is kept before the form is shown so that its disposal along with the form can
        ' be checked after the Using block.
        Dim menu As ContextMenuStrip = box.ContextMenuStrip
        Using ShowForm(box)
            Assert.False(RightClick(box))
        End Using
        Assert.True(menu.IsDisposed)
    End Sub

    '
    ' Enter
    '
    <Fact>
    Public Sub EnterMovesTheFocusToTheNextControl()
        Dim first As New RWText
        Dim second As New RWText
        Dim movedTo As Boolean
        ' RunSteps sends Enter on one timer tick and reads the focus on the next one, under the
        ' form's own message loop.
        RunSteps(ShowForm(first, second), Sub() Key(first, Keys.Return, vbCr), Sub() movedTo = second.Focused)
        Assert.True(movedTo)
    End Sub

    <Fact>
    Public Sub EnterBreaksTheLineOnlyInAMultilineBox()
        Dim box As New RWText With {.Multiline = True}
        Dim singleLine As New RWText With {.EnterNextControl = False}
        Using ShowForm(box, singleLine)
            Key(box, Keys.Control Or Keys.Return, vbLf)
            Assert.Equal(vbLf, box.Text)
            box.EnterNextControl = False
            Dim press As KeyPressEventArgs = Key(box, Keys.Return, vbCr)
            ' Left to the native box, which breaks the line.
            Assert.False(press.Handled)
            Assert.Equal(vbCr, press.KeyChar.ToString())
            singleLine.Focus()
            ' A result of Nothing means KeyDown suppressed the key press. With EnterNextControl
            ' off, a single-line box neither breaks the line nor moves the focus.
            Assert.Null(Key(singleLine, Keys.Return, vbCr))
            Assert.True(singleLine.Focused)
        End Using
    End Sub

    '
    ' Read-only
    '
    <Fact>
    Public Sub ReadOnlyBoxChangesNothing()
        Dim box As New RWText With {.ShowContextMenu = True}
        Using ShowForm(box)
            ' The text is set before ReadOnly. Then every editing path is tried: typing,
            ' Backspace, Delete, cut, paste, Enter, and menu items 0, 2 and 3.
            box.Text = "abc"
            box.ReadOnly = True
            box.Select(1, 1)
            CopyFromOtherProgram("xyz")
            Press(box, "d")
            Key(box, Keys.Back, vbBack)
            Key(box, Keys.Delete)
            Key(box, Keys.Control Or Keys.X, ChrW(24))
            Key(box, Keys.Control Or Keys.V, ChrW(22))
            Key(box, Keys.Return, vbCr)
            ClickItem(box, 0)
            ClickItem(box, 2)
            ClickItem(box, 3)
            Assert.Equal("abc", box.Text)
        End Using
    End Sub

    '
    ' Select on focus
    '
    <Fact>
    Public Sub EnteringAndTheFirstClickSelectAllOnlyWithHighlightText()
        Dim highlighted As New RWText With {.Text = "abc"}
        Dim plain As New RWText With {.Text = "abc", .HighlightText = False}
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        ' An extra first box takes the initial focus, so focusing the next two boxes is a real
        ' entry.
        Using ShowForm(New RWText, highlighted, plain)
            highlighted.Focus()
            Assert.Equal(3, highlighted.SelectionLength)
            highlighted.Select(1, 0)
            ' The first click after entering selects all again, even though the caret was placed.
            ' The second click leaves the caret where it was put.
            CallProtected(highlighted, "OnMouseUp", click)
            Assert.Equal(3, highlighted.SelectionLength)
            highlighted.Select(1, 0)
            CallProtected(highlighted, "OnMouseUp", click)
            Assert.Equal(0, highlighted.SelectionLength)
            plain.Select(2, 1)
            ' Without HighlightText, entering the box moves the caret to the start and drops the
            ' earlier selection.
            plain.Focus()
            Assert.Equal(0, plain.SelectionStart)
            Assert.Equal(0, plain.SelectionLength)
        End Using
    End Sub

    '
    ' IME on focus, read back through the same IME functions (stubs/libImm32.so here)
    '
    Private Declare Function ImmGetContext Lib "Imm32.dll" (ByVal hWnd As Integer) As Integer
    Private Declare Function ImmGetOpenStatus Lib "Imm32.dll" (ByVal hIMC As Integer) As Integer
    Private Declare Function ImmGetConversionStatus Lib "Imm32.dll" (ByVal hIMC As Integer, ByRef conversion As Integer, ByRef sentence As Integer) As Integer

    ''' <summary>
    ''' Returns the open status, the conversion mode and the sentence mode of the box's input
    ''' context, in that order.
    ''' </summary>
    Private Shared Function ImeState(ByVal box As RWText) As Integer()
        Dim hIMC As Integer = ImmGetContext(box.Handle.ToInt32())
        Dim conversion, sentence As Integer
        ImmGetConversionStatus(hIMC, conversion, sentence)
        Return New Integer() {ImmGetOpenStatus(hIMC), conversion, sentence}
    End Function

    <Fact>
    Public Sub EnteringTheBoxAppliesImeModeAndStatus()
        Dim boxes As RWText() = {New RWText With {.ImeMode = ImeMode.Hiragana},
                                 New RWText With {.ImeMode = ImeMode.KatakanaHalf, .IMEStatus = RWText.geImeConvertStatus.gnConvertOff},
                                 New RWText With {.ImeMode = ImeMode.Off},
                                 New RWText With {.ImeMode = ImeMode.Disable}}
        Using ShowForm(boxes)
            For Each box As RWText In boxes
                box.Focus()
            Next
            ' Each box was entered in turn. Each row is what that box's ImeMode and IMEStatus
            ' leave in its input context.
            Assert.Equal({1, &H9, &H8}, ImeState(boxes(0)))
            Assert.Equal({1, &H3, 0}, ImeState(boxes(1)))
            Assert.Equal(0, ImeState(boxes(2))(0))
            ' With the IME disabled, the box has no input context at all.
            Assert.Equal(0, ImmGetContext(boxes(3).Handle.ToInt32()))
        End Using
    End Sub

    '
    ' Disabled colour
    '
    <Fact>
    Public Sub WmEnableTurnsTheTextGrayAndBack()
        Dim box As New RWText With {.ForeColor = Color.Navy}
        Using ShowForm(box)
            ' &HA is WM_ENABLE, where a wParam of 0 means disabled and 1 means enabled. The colour
            ' is read through Control's ForeColor.
            Deliver(box, &HA, IntPtr.Zero, IntPtr.Zero)
            Assert.Equal(Color.DarkGray, CType(box, Control).ForeColor)
            Deliver(box, &HA, New IntPtr(1), IntPtr.Zero)
            Assert.Equal(Color.Navy, CType(box, Control).ForeColor)
            box.OwnerEnabledColor = False
            Deliver(box, &HA, IntPtr.Zero, IntPtr.Zero)
            Assert.Equal(Color.Navy, CType(box, Control).ForeColor)
        End Using
    End Sub

    '
    ' Settings mirror
    '
    <Fact>
    Public Sub XPropValueMirrorsTheSettingsAsTheyAreSet()
        Dim box As New RWText With {.Format = "9", .MaxLength = 4, .Text = "12a345", .AllowSpace = False,
                                    .HighlightText = False, .LengthAsByte = True, .ShowContextMenu = True,
                                    .ImeMode = ImeMode.Katakana, .IMEStatus = RWText.geImeConvertStatus.gnConvertOff}
        Dim mirror As RWProperty = box.XPropValue
        ' Format and MaxLength are set before Text in the initializer, so "12a345" is masked to
        ' 12345 and then cut to 1234.
        Assert.Equal({"9", "1234"}, {mirror.C02_Format, mirror.C02_Text})
        ' The mirrored gnConvertOff reads as 0.
        Assert.Equal({4, 0}, {mirror.C02_MaxLength, mirror.C02_IMEStatus})
        Assert.Equal({False, False, True, True}, {mirror.C02_AllowSpace, mirror.C02_HighlightText, mirror.C02_LengthAsByte, mirror.C02_ShowContextMenu})
        Assert.Equal(ImeMode.Katakana, mirror.C02_ImeMode)
    End Sub

End Class
