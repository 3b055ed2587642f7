' Extends the Windows Forms TextBox so that every typed, pasted or assigned character passes
' through a per-control format mask, a space rule and a length limit counted either in characters
' or in Shift_JIS bytes. Keystrokes go OnKeyDown, then OnKeyPress, then IsTextMaskCheck, then
' OverWriteChar. Pastes go through PasteClipBoard and assigned text through the Text setter and
' getInputString, and both reuse IsTextMaskCheck and TextLengthCheck one character at a time.
' OnTextChanged cuts any other excess with TrimText. On focus entry, setImmConversionMode drives
' the Windows IME through Imm32 according to ImeMode and IMEStatus. The property setters copy
' their values into an RWProperty object, and XPropValue applies such an object back through the
' same setters.
Option Strict On
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

''' <summary>
''' Settings live in the m_ fields below; the public properties are thin wrappers that also mirror
''' each value into m_PropValue, and a custom context menu replaces the default editing menu.
''' </summary>
Public Class RWText
    Inherits System.Windows.Forms.TextBox
    ''' <summary>
    ''' キーマスク文字
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strNumSymbol As String = "#"         '数字記号
    ''' <summary>
    ''' Mask letters are matched one input character at a time, so Format is a set of allowed kinds
    ''' rather than a positional pattern; the order of letters in Format only decides which rule
    ''' IsTextMaskCheck tries first.
    ''' </summary>
    Protected Const strNumericMask As String = "9"         '数字
    Protected Const strAlfaMask As String = "A"         '英字大文字
    Protected Const strHalfAlfaMask As String = "a"         '英字小文字
    Protected Const strHalfSizeMask As String = "H"         '半角文字（全角も含む）
    Protected Const strHalfSizeKatakanaMask As String = "K"         '半角カナ
    ''' <summary>
    ''' The full-size mask letter is itself a full-width character, so FormatCheck rejects a
    ''' half-width letter typed in its place.
    ''' </summary>
    Protected Const strFullSizeMask As String = "Ｚ"        '全角
    ''' <summary>
    ''' メニュー項目定数
    ''' </summary>
    ''' <remarks></remarks>
    Protected Enum meMenu
        ''' <summary>
        ''' The values are indexes into m_ContextMenu.Items as built in InitClass; index 4 is the
        ''' separator, which is why select-all is 5.
        ''' </summary>
        meCut = 0
        meCopy = 1
        mePaste = 2
        meDel = 3
        meAllSel = 5
    End Enum
    ''' <summary>
    ''' ItemClicked dispatches by comparing the clicked item's Text with these captions, so a
    ''' caption change here changes both the menu item and its match.
    ''' </summary>
    Protected Const m_CONSTsCut As String = "切り取り(&T)"
    Protected Const m_CONSTsCopy As String = "コピー(&C)"
    Protected Const m_CONSTsPaste As String = "貼り付け(&P)"
    Protected Const m_CONSTsDel As String = "削除(&D)"
    Protected Const m_CONSTsAllSel As String = "全て選択(&A)"
    ''' <summary>
    ''' WM_ENABLE, handled in WndProc; a wParam of 1 means the window is being enabled.
    ''' </summary>
    Protected Const m_CONST_WM_ENABLE As Integer = &HA
    Protected Const m_CONST_WM_PARAM_TRUE As Integer = 1
    Protected Const m_CONST_HalfSpace As String = " "
    Protected Const m_CONST_FullSpace As String = "　"
    ''' <summary>
    ''' Enter arrives in KeyPress as char 13 and Ctrl+Enter as char 10; OnKeyPress and
    ''' IsTextMaskCheck compare against these codes.
    ''' </summary>
    Protected Const m_KEY_CTL_ENTER As Integer = 10
    Protected Const m_KEY_ENTER As Integer = 13
    Protected Const m_KEY_CTL_V As Integer = 22
    ''' <summary>
    ''' IMEステータス切り替え列挙
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum geImeConvertStatus As Integer
        ''' <summary>
        ''' gnConvertOn makes setImmConversionMode set the phrase-predict sentence mode;
        ''' gnConvertOff sets no sentence mode.
        ''' </summary>
        gnConvertOff = 0
        gnConvertOn = 1
    End Enum
    ''' <summary>
    ''' IMEステータス切り替え定数
    ''' </summary>
    ''' <remarks></remarks>
    Private Const mnIME_CMODE_ALPHANUMERIC As Integer = &H0
    ''' <summary>
    ''' Imm32 conversion-mode and sentence-mode bit flags; setImmConversionMode combines some of
    ''' them with Or, for example NATIVE Or KATAKANA Or FULLSHAPE gives 1 + 2 + 8 = 11.
    ''' </summary>
    Private Const mnIME_CMODE_NATIVE As Integer = &H1
    Private Const mnIME_CMODE_KATAKANA As Integer = &H2
    Private Const mnIME_CMODE_FULLSHAPE As Integer = &H8
    Private Const mnIME_CMODE_ROMAN As Integer = &H10
    Private Const mnIME_SMODE_NONE As Integer = &H0
    Private Const mnIME_SMODE_PLURALCLAUSE As Integer = &H1
    Private Const mnIME_SMODE_SINGLECONVERT As Integer = &H2
    Private Const mnIME_SMODE_AUTOMATIC As Integer = &H4
    Private Const mnIME_SMODE_PHRASEPREDICT As Integer = &H8
    Private Const mnIME_SMODE_CONVERSATION As Integer = &H10
    '
    Private Enum meIME_MODE
        mlIME_MODE_DEFAULT = 0
        mlIME_MODE_ON = 1
        mlIME_MODE_OFF = 2
        mlIME_MODE_OFFFIX = 3
        mlIME_MODE_HIRA = 4
        mlIME_MODE_ZENKATA = 5
        mlIME_MODE_HANKATA = 6
        mlIME_MODE_ZENEISU = 7
        mlIME_MODE_HANEISU = 8
    End Enum


    ''' <summary>
    ''' 変数定義
    ''' </summary>
    ''' <remarks></remarks>
    Protected mbDisposed As Boolean = False
    ''' <summary>
    ''' Validated mask from the Format setter; Nothing or "" means no character-kind filtering, only
    ''' the length limit.
    ''' </summary>
    Protected m_CustomMask As String
    Protected m_IsHighlightText As Boolean = True   'HighlightText(選択状態)フラグ
    Protected m_IsAllowSpace As Boolean = True      'スペース入力可能フラグ
    ''' <summary>
    ''' Logical limit read by TextLengthCheck and TrimText, where 0 disables the limit; the base
    ''' TextBox MaxLength is set to twice this value so the native limit does not cut input before
    ''' the byte-aware checks run.
    ''' </summary>
    Protected m_MaxLength As Integer = 50           '最大入力文字数
    ''' <summary>
    ''' When True, lengths are Shift_JIS byte counts, so a full-width character adds 2 toward
    ''' m_MaxLength and a half-width one adds 1.
    ''' </summary>
    Protected m_IsLengthAsByte As Boolean = False   '入力最大文字　WARNING:バイト単位ON時は2文字も1文字としてカウント
    ''' <summary>
    ''' Set once OnMouseUp has done its select-all, so later clicks can place the caret; OnLeave and
    ''' OnMouseLeave clear it.
    ''' </summary>
    Protected m_IsMouseTextFocus As Boolean = False 'マウスフォーカスがテキストにある状態フラグ
    Protected m_IsShowContextMenu As Boolean = False '右ボタンメニュー表示フラグ
    Protected m_ImeStatus As geImeConvertStatus = geImeConvertStatus.gnConvertOn '初期値(日本語ON(変換可))
    Protected m_ImeMode As ImeMode
    Protected m_IsOwnerEnabledColor As Boolean = True '有効・無効プロパティのテキストに親の色を使用するかのフラグ
    Protected m_IsEnterNextControl As Boolean = True '単数行の時、Enterキーを押した時に次のコントロールへTAB移動を行うフラグ
    Protected m_DefaultValueColor As Color = Color.Black '初期カラー

    ''' <summary>
    ''' While False, OnTextChanged does nothing, not even raising TextChanged; the Text setter uses
    ''' this to make its clearing step silent.
    ''' </summary>
    Protected m_IsTextChangeEvent As Boolean = True      'プロパティ操作でTextChangeイベントを実行するかのフラグ
    ''' <summary>
    ''' Snapshot object created in InitClass; setters write into it and setDialogProperty replaces
    ''' it with the assigned object.
    ''' </summary>
    Protected m_PropValue As RWProperty = Nothing
    ''' <summary>
    ''' One-shot flag: OnKeyDown sets it for Ctrl+V and Escape so the next KeyPress is dropped, and
    ''' OnKeyPress clears it in its Finally; during PasteClipBoard it also lets the H mask accept
    ''' half-width characters while Ctrl is held.
    ''' </summary>
    Private m_IsPasting As Boolean = False
    ''' <summary>
    ''' WithEvents binds the Opening and ItemClicked handlers, and the binding follows whatever menu
    ''' is assigned here, so the reassignment in InitClass moves the handlers to the new menu.
    ''' </summary>
    Protected WithEvents m_ContextMenu As ContextMenuStrip
    ''' <summary>
    ''' The set of characters FormatCheck accepts in Format.
    ''' </summary>
    Protected m_TextMaskArr() As String = {strNumSymbol, strNumericMask, strAlfaMask, strHalfAlfaMask, strHalfSizeMask, strHalfSizeKatakanaMask, strFullSizeMask}

    ''' <summary>
    ''' IME操作のAPI呼び出し定義
    ''' </summary>
    ''' <param name="hWnd"></param>
    ''' <param name="hIMC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function ImmGetContext Lib "Imm32.dll" (ByVal hWnd As Integer) As Integer
    Private Declare Function ImmReleaseContext Lib "Imm32.dll" (ByVal hWnd As Integer, ByVal hIMC As Integer) As Integer
    Private Declare Function ImmGetOpenStatus Lib "Imm32.dll" (ByVal hIMC As Integer) As Integer
    Private Declare Function ImmSetOpenStatus Lib "Imm32.dll" (ByVal hIMC As Integer, ByVal fOpen As Integer) As Integer
    Private Declare Function ImmGetConversionStatus Lib "Imm32.dll" (ByVal hIMC As Integer, ByRef lpConversion As Integer, ByRef lpSentence As Integer) As Integer
    Private Declare Function ImmSetConversionStatus Lib "Imm32.dll" (ByVal hIMC As Integer, ByVal conversion As Integer, ByVal sentence As Integer) As Integer
    Private Declare Function ImmAssociateContext Lib "Imm32.dll" (ByVal hWnd As Integer, ByVal hIMC As Integer) As Integer

    ''' <summary>
    ''' Runs the inherited Dispose(Boolean) and suppresses finalization; exceptions are rethrown to
    ''' the caller.
    ''' </summary>
    Public Overloads Sub Dispose() '実装IDisposable
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Errors are swallowed here, since an exception escaping a finalizer would end the process.
    ''' </summary>
    Protected Overrides Sub Finalize() 'デストラクタ
        Try
            Dispose(False) '他から参照されている可能性があるため、Dispose(true)はだめ
        Catch
        End Try
    End Sub
    '
    '
    Public Sub New()
        ' m_ContextMenu briefly holds whatever ContextMenuStrip exists after InitializeComponent;
        ' InitClass then replaces it with the menu this class builds.
        MyBase.New()
        InitializeComponent()
        m_ContextMenu = Me.ContextMenuStrip
        Call InitClass() '初期化
    End Sub

    ''' <summary>
    ''' Creates the property snapshot for the text-control type and builds the context menu in the
    ''' order meMenu expects.
    ''' </summary>
    Private Sub InitClass()

        m_PropValue = New RWProperty(RWProperty.geCntlType.glText)
        '
        m_ContextMenu = New ContextMenuStrip
        Dim Separator As ToolStripSeparator
        Separator = New ToolStripSeparator
        ' The strip is assigned and the legacy ContextMenu cleared so a right click shows only
        ' this strip.
        Me.ContextMenuStrip = m_ContextMenu
        Me.ContextMenu = Nothing
        '
        m_ContextMenu.Items.Clear()
        ' The order matters: mContextMenu_Opening addresses items by meMenu index, so inserting an
        ' item here shifts every index after it.
        m_ContextMenu.Items.Add(m_CONSTsCut)
        m_ContextMenu.Items.Add(m_CONSTsCopy)
        m_ContextMenu.Items.Add(m_CONSTsPaste)
        m_ContextMenu.Items.Add(m_CONSTsDel)
        m_ContextMenu.Items.AddRange(New ToolStripItem() {Separator})
        m_ContextMenu.Items.Add(m_CONSTsAllSel)
        '
    End Sub
    '
    ' HighlightText - 選択状態テキスト
    ' AllowSpace    - 半角スペース、全角スペース入力可能フラグ
    '
    '
    ' スペース入力可
    '
    <Category("XCOM025C02 Property"), _
    Description("スペースを入力可能にするかどうかを設定します。")> _
    Public Property AllowSpace() As Boolean
        Get
            Return Me.m_IsAllowSpace
        End Get
        Set(ByVal valueAllow As Boolean)
            ' Each setter like this one mirrors its value into m_PropValue, so the XPropValue
            ' getter reflects the current settings.
            Me.m_IsAllowSpace = valueAllow
            m_PropValue.C02_AllowSpace = m_IsAllowSpace
        End Set
    End Property
    '
    '最大入力文字数
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    DefaultValue(50), Description("テキスト ボックスに入力できる文字の最大数を設定します。 "), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Overrides Property MaxLength() As Integer
        Get
            Return Me.m_MaxLength
        End Get
        Set(ByVal valueLen As Integer)
            ' Example: MaxLength 10 with LengthAsByte on allows 20 characters natively, and for
            ' ten full-width characters (20 bytes) TrimText keeps the first five; assigning
            ' MyBase.Text also passes through OnTextChanged.
            Me.m_MaxLength = valueLen
            MyBase.MaxLength = valueLen * 2
            MyBase.Text = Me.TrimText(MyBase.Text)
            m_PropValue.C02_MaxLength = m_MaxLength
        End Set
    End Property
    '
    ' 選択表示
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("フォーカス取得時に、テキストを選択するかどうかを設定。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property HighlightText() As Boolean
        Get
            Return Me.m_IsHighlightText
        End Get
        Set(ByVal valueHL As Boolean)
            Me.m_IsHighlightText = valueHL
            m_PropValue.C02_HighlightText = m_IsHighlightText
        End Set
    End Property
    '
    ' 長さをバイト単位にするか
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("入力可能な最大文字数をバイト単位と文字単位のどちらで処理するかを設定します。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property LengthAsByte() As Boolean
        Get
            Return Me.m_IsLengthAsByte
        End Get
        Set(ByVal valueLenByte As Boolean)
            ' Changing the unit leaves the current text as it is until the next text change runs
            ' TrimText in OnTextChanged.
            Me.m_IsLengthAsByte = valueLenByte
            m_PropValue.C02_LengthAsByte = m_IsLengthAsByte
        End Set
    End Property
    '
    ' 入力可能な文字種を設定する()
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("入力可能な文字種を設定します。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property Format() As String
        Get
            ' Nothing is turned into "" so callers can compare the mask with strings.
            If m_CustomMask Is Nothing Then
                m_CustomMask = ""
            End If
            Return Me.m_CustomMask
        End Get
        Set(ByVal strSetValue As String)
            Try
                ' FormatCheck returns "" when any character is not a mask letter, so an invalid
                ' mask becomes "no mask" at run time; for example "9A" is kept and "9X" becomes
                ' "".
                m_CustomMask = Me.FormatCheck(strSetValue)
                If Me.DesignMode Then
                    ' The designer message appears only when a non-empty value was rejected, not
                    ' when the mask was deliberately cleared.
                    If m_CustomMask = "" And strSetValue <> Nothing And strSetValue <> "" Then
                        Me.MessageBoxShow("入力可能な文字種に誤りがあります。", "Formatプロパティ")
                    End If
                End If
                ' A new non-empty mask clears the text because existing content may not fit it; an
                ' empty mask only trims to the length limit.
                If m_CustomMask <> "" Then
                    MyBase.Text = ""
                Else
                    MyBase.Text = Me.TrimText(MyBase.Text)
                End If
                '
                m_PropValue.C02_Format = m_CustomMask
            Catch ex As Exception
            End Try
        End Set
    End Property
    '
    ' Text
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("コントロール内の入力文字のみを設定します。"), _
    [ReadOnly](False), DesignOnly(False), _
    DefaultValue(0)> _
    Public Shadows Property Text() As String
        Set(ByVal value As String)
            ' The box is cleared silently first because IsTextMaskCheck measures each character
            ' against the current MyBase.Text; with the old text still present the length check
            ' would refuse valid input. Example: Format "9", MaxLength 3 and value "1a2345" give
            ' "123", because "a" is skipped and "4" would exceed the limit.
            Try
                m_IsTextChangeEvent = False
                MyBase.Text = ""
                m_IsTextChangeEvent = True
                MyBase.Text = getInputString(value)
                ' The stored snapshot holds the filtered text, not the value passed in.
                m_PropValue.C02_Text = MyBase.Text
            Catch ex As Exception
            End Try
        End Set
        Get
            Return MyBase.Text
        End Get
    End Property

    <Category("XCOM025C02 Property"), _
    Description("コンテキストメニューを表示するかどうかを指定します。")> _
    Public Property ShowContextMenu As Boolean
        Get
            Return Me.m_IsShowContextMenu
        End Get
        Set(ByVal value As Boolean)
            ' While False, mContextMenu_Opening cancels every opening, so no menu appears.
            Me.m_IsShowContextMenu = value
            m_PropValue.C02_ShowContextMenu = Me.m_IsShowContextMenu
        End Set
    End Property
    '
    ' IMEステータス切り替え
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("IMEの変換状態を設定します。デフォルトは、変換する(gnConvertOn)です。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property IMEStatus() As geImeConvertStatus
        Get
            Return Me.m_ImeStatus
        End Get
        Set(ByVal value As geImeConvertStatus)
            Try
                ' Takes effect on the next focus entry, when setImmConversionMode chooses the
                ' sentence mode from it.
                Me.m_ImeStatus = value
                m_PropValue.C02_IMEStatus = m_ImeStatus
            Catch ex As Exception
            End Try
        End Set
    End Property
    '
    ' ImeMode - IME
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("このコントロールのIMEの状態を設定します。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Overloads Property ImeMode() As ImeMode
        Get
            Return Me.m_ImeMode
        End Get
        Set(ByVal value As ImeMode)
            Try
                ' Kept in m_ImeMode and reassigned to the base on every OnEnter by
                ' setImmConversionMode, which also maps it to Imm32 conversion flags.
                Me.m_ImeMode = value
                MyBase.ImeMode = value
                m_PropValue.C02_ImeMode = Me.m_ImeMode
            Catch ex As Exception
            End Try
        End Set
    End Property
    '
    ' 親の色を反映
    '
    <Browsable(False), Category("XCOM025C02 Property"), _
    Description("有効・無効プロパティが設定された場合、親コンテナの色を使用するかを設定します。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property OwnerEnabledColor() As Boolean
        Get
            Return Me.m_IsOwnerEnabledColor
        End Get
        Set(ByVal value As Boolean)
            Try
                ' Read by WndProc when the control is disabled.
                Me.m_IsOwnerEnabledColor = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    '
    ' Enterキー動作関連のプロパティ
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("ENTERキーの動作を設定します。"), _
    [ReadOnly](False), DesignOnly(False)> _
    Public Property EnterNextControl() As Boolean
        Get
            Return Me.m_IsEnterNextControl
        End Get
        Set(ByVal value As Boolean)
            Try
                ' Read by OnKeyDown for Enter handling and by OnKeyPress to let multiline
                ' line-break characters through.
                Me.m_IsEnterNextControl = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    '
    ' デフォルトカラー
    '
    <Category("XCOM025C02 Property"), _
    Description("テキストを表示する前景色を設定します。"), _
    DefaultValue(GetType(Color), "WindowText")> _
    Public Overloads Property ForeColor() As Color
        Get
            ' Returns the stored colour rather than the base one, because WndProc paints DarkGray
            ' while disabled and restores this value on enable.
            Return m_DefaultValueColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.m_DefaultValueColor = value
            MyBase.ForeColor = value
        End Set
    End Property
    '
    '
    '
    <Browsable(True), Category("XCOM025C02 Property"), _
    Description("プロパティ値の設定を行います。"), _
    DesignOnly(True), [ReadOnly](False)> _
    Public Property XPropValue() As RWProperty
        Get
            ' Returns the live snapshot object, not a copy made here.
            Return m_PropValue
        End Get
        Set(ByVal value As RWProperty)
            Try
                ' Only a property object whose DialogResult is OK is applied.
                If Not value Is Nothing AndAlso value.DialogResult = RWProperty.geDialogResult.OK Then
                    ' setDialogProperty copies the object's fields through the public setters.
                    Call Me.setDialogProperty(value)
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

#Region "  プロパティ継続オーバーライド  "
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Only WM_ENABLE is intercepted; all other messages go straight to the base.
        If m.Msg = m_CONST_WM_ENABLE Then
            If m.WParam.ToInt32() = m_CONST_WM_PARAM_TRUE Then
                ' On enabling, the stored colour is restored before the base processes the
                ' message.
                If MyBase.ForeColor <> m_DefaultValueColor Then
                    MyBase.ForeColor = m_DefaultValueColor
                End If
                MyBase.WndProc(m)
            Else
                ' On disabling, the message is not passed to MyBase.WndProc; only the colour
                ' changes, and only when OwnerEnabledColor is True.
                If m_IsOwnerEnabledColor Then
                    MyBase.ForeColor = Color.DarkGray
                End If
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    '
    ' OnMouseUp
    '
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' Select-all happens on the first click after focus when nothing was drag-selected;
        ' setting m_IsMouseTextFocus stops later clicks from reselecting, so the caret can be
        ' placed.
        MyBase.OnMouseUp(e)
        Try
            If Me.m_IsHighlightText Then
                If Not Me.m_IsMouseTextFocus Then
                    If MyBase.SelectionLength = 0 Then

                        Me.SelectionStart = 0
                        MyBase.SelectionLength = MyBase.TextLength
                        Me.SelectAll()
                        Me.SelectAll()
                        m_IsMouseTextFocus = True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    '
    ' OnMouseEnter
    '
    Protected Overloads Sub OnMouseEnter(ByVal e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        Try
            ' The flag is False only when the box is unfocused and has no selection, which is the
            ' one case where the next OnMouseUp selects all.
            If Not MyBase.Focused And MyBase.SelectionLength = 0 Then
                Me.m_IsMouseTextFocus = False
            Else
                Me.m_IsMouseTextFocus = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overloads Sub OnMouseLeave(ByVal e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        Try
            ' With HighlightText on, leaving with the mouse resets the flag and drops the
            ' selection to a caret at position 0.
            If Me.m_IsHighlightText Then
                Me.m_IsMouseTextFocus = False
                Me.SelectionStart = 0
                MyBase.SelectionLength = 0
            End If
        Catch ex As Exception
        End Try
    End Sub
    '
    ' OnEnter
    '
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        'IMEオン、オフ設定
        MyBase.OnEnter(e)
        Try
            ' The IME is configured before the selection changes, so the first keystroke already
            ' uses the chosen mode.
            Me.setImmConversionMode()
            ' With HighlightText, all text is selected so typing replaces it; otherwise the caret
            ' goes to the start.
            If Me.m_IsHighlightText Then
                ' テキストを選択
                Me.SelectAll()
                Me.SelectAll()
            Else
                ' 選択を解除
                Me.SelectionStart = 0
                MyBase.SelectionLength = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    '
    ' OnLeave
    '
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        Try
            ' Reset so the next click after focus returns selects all again.
            Me.m_IsMouseTextFocus = False
        Catch ex As Exception
        End Try
    End Sub
    '
    ' OnKeyPress
    '
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' デザインモード時は処理しない
        If Me.DesignMode Then
            ' The designer gets no filtering; strKey receives the replacement text chosen by
            ' IsTextMaskCheck.
            Exit Sub
        End If
        Dim strKey As String = ""
        Dim cKeyChar As Char = Nothing

        ' The base runs first, so KeyPress subscribers see the raw character before filtering.
        MyBase.OnKeyPress(e)
        '
        Try
            '
            cKeyChar = e.KeyChar
            ' Drops the character that follows Ctrl+V (char 22) or Escape (char 27), which
            ' OnKeyDown marked through m_IsPasting.
            If m_IsPasting Then
                m_IsPasting = False
                e.Handled = True
                e.KeyChar = Chr(0)
                Exit Sub
            End If
            '
            ' 読み取り専用
            If Me.ReadOnly Then
                ' Read-only refuses every character, including Backspace, which otherwise passes
                ' through untouched to the base editing.
                e.Handled = True
                Exit Sub
            End If
            '
            ' Backspace
            If e.KeyChar = Chr(Keys.Back) Then
            Else
                '
                ' 文字マスクチェック
                If Me.IsTextMaskCheck(e.KeyChar, strKey) Then

                    'Backspace以外で全選択かつ入力文字が正しくない場合はキーを消費する
                    e.Handled = True
                    ' Rejected: the character is cleared so nothing is inserted.
                    e.KeyChar = Chr(0)
                Else

                    ' Enter or Ctrl+Enter in a multiline box with EnterNextControl off keeps its
                    ' character so the native TextBox inserts the line break.
                    If m_IsEnterNextControl = False And MyBase.Multiline = True And (Asc(cKeyChar) = m_KEY_CTL_ENTER Or Asc(cKeyChar) = m_KEY_ENTER) Then
                        e.KeyChar = cKeyChar
                    Else

                        ' Native insertion is suppressed and OverWriteChar inserts strKey itself,
                        ' since the filter may have replaced the key; for example, under mask "9"
                        ' without "Ｚ", a full-width "１" is inserted as "1".
                        e.KeyChar = Chr(0)
                        OverWriteChar(strKey)

                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            ' The flag is cleared on every path, so it never outlives one KeyPress.
            m_IsPasting = False
        End Try
    End Sub
    '
    ' 上書き上入力
    '
    Protected Function OverWriteChar(ByVal strKey As String) As Boolean
        ' nIndex is read before the selection is removed, which equals where the selection
        ' started, so insertion lands in the right place. Example: "abcd" with start 1 and length
        ' 2 plus key "X" gives "ad", then "aXd", with the caret at 2.
        Dim intLoop As Integer
        Dim nIndex As Integer = MyBase.SelectionStart
        Dim strText As String
        Dim iKey As Char

        strText = MyBase.Text
        Try
            If Me.SelectionLength > 0 Then
                Me.DeleteSelTxt(strText)
            End If
            '
            For intLoop = 0 To strKey.Length - 1
                iKey = strKey.Chars(intLoop)

                ' Null characters in strKey are skipped rather than inserted.
                If iKey = Nothing Then
                Else
                    strText = strText.Insert(nIndex, iKey)
                    nIndex += 1
                End If
            Next
            '
            MyBase.Text = strText
            ' The caret goes after the inserted text; the assignment above also passes through
            ' OnTextChanged, which trims to the limit.
            MyBase.SelectionStart = nIndex
            '
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    '
    ' OnKeyDown
    '
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' In the designer, keys bypass all handling, including the base handler.
        If Me.DesignMode Then
            Exit Sub
        End If
        MyBase.OnKeyDown(e)
        '
        Try
            '
            If e.Shift = True Then
                '-------------------------------------------------------
                ' Shift　+　 ←、→ のキー操作
                '-------------------------------------------------------
                If e.KeyCode = Keys.Left Or e.KeyCode = Keys.Right Then
                    ' Shift+Left and Shift+Right go to the base selection handling; while Shift is
                    ' held, the Ctrl shortcuts below are skipped, so Ctrl+Shift combinations fall
                    ' through.
                    Exit Sub
                End If
                '
            Else
                '
                If e.Control = True Then
                    '-------------------------------------------------------
                    ' CTRL　+　キー操作
                    '-------------------------------------------------------
                    If e.KeyCode = Keys.X Then
                        '----------------------
                        ' 読み取り専用かチェック
                        If Me.ReadOnly Then
                            e.Handled = True
                            Exit Sub
                        End If
                        ' Copies, then removes the selection; SuppressKeyPress keeps the control
                        ' character away from OnKeyPress and the base cut.
                        DelCopyClipBoard()
                        e.Handled = True
                        e.SuppressKeyPress = True
                        Exit Sub
                        '
                    ElseIf e.KeyCode = Keys.C Then
                        ' Copies the selected substring.
                        CopyClipBoard()
                        e.Handled = True
                        e.SuppressKeyPress = True
                        Exit Sub
                        '
                    ElseIf e.KeyCode = Keys.V Then
                        '----------------------
                        ' 読み取り専用かチェック
                        If Me.ReadOnly Then
                            e.Handled = True
                            Exit Sub
                        End If
                        'V キーを押している状態なので、キーは貼り付けにする
                        m_IsPasting = True
                        PasteClipBoard()
                        e.Handled = True
                        Exit Sub
                    ElseIf e.KeyCode = Keys.A Then
                        ' SuppressKeyPress stops the base from also receiving the character for
                        ' Ctrl+A.
                        Me.SelectAll()
                        e.Handled = True
                        e.SuppressKeyPress = True
                        Exit Sub
                        '
                    End If
                End If
            End If
            ' Escape is consumed, and m_IsPasting makes the following KeyPress be dropped as
            ' well.
            If e.KeyCode = Keys.Escape Then
                m_IsPasting = True
                e.Handled = True
                Exit Sub
            End If

            'Del, Backキーでの読み取り専用かチェック
            If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then

                ' Back and Delete are blocked in read-only mode; otherwise they go to the base.
                If MyBase.ReadOnly Then
                    e.Handled = True
                    Exit Sub
                End If
            End If
            '-------------------------------------------------------
            ' Enter
            '-------------------------------------------------------
            If e.KeyCode = Keys.Return Then
                '読み取り専用の場合、無視
                If Me.ReadOnly Then
                    e.Handled = True
                    Exit Sub
                End If
                '１行モード、タブ切り替え
                If e.Shift = False And e.Control = False And e.Alt = False And m_IsEnterNextControl Then
                    ' Plain Enter with EnterNextControl moves focus by sending TAB, even in
                    ' multiline boxes; no character is typed.
                    System.Windows.Forms.SendKeys.Send("{TAB}")
                    e.SuppressKeyPress = True
                    e.Handled = True
                    Exit Sub
                ElseIf e.Shift = False And e.Control = True And e.Alt = False And MyBase.Multiline Then
                    ' ２行モードのコントロール＋Enterキー改行
                    e.SuppressKeyPress = False
                    Exit Sub
                ElseIf m_IsEnterNextControl = False And MyBase.Multiline Then
                    ' ２行モードの通常Enter改行
                    e.SuppressKeyPress = False
                    Exit Sub
                Else
                    ' Every other Enter combination is swallowed, for example any Enter in a
                    ' single-line box with EnterNextControl off.
                    e.SuppressKeyPress = True
                    e.Handled = True
                    Exit Sub
                End If
            End If
            '
        Catch ex As Exception
        End Try
    End Sub

    '
    ' OnTextChanged
    '
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Runs for every change, including native typing, Backspace and base edits, and cuts the
        ' text to the limit with TrimText.
        Dim intSelPos As Integer
        Dim strTextTrim As String

        If Me.DesignMode Then
            Exit Sub
        End If
        If m_IsTextChangeEvent Then
            strTextTrim = Me.TrimText(MyBase.Text)
            intSelPos = MyBase.SelectionStart
            ' When a trim is needed, assigning MyBase.Text re-enters this method, which then finds
            ' nothing to trim and raises TextChanged, so subscribers see one event with the
            ' trimmed value.
            If strTextTrim = MyBase.Text Then
                MyBase.OnTextChanged(e)
            Else
                MyBase.Text = strTextTrim
                ' The caret is put back at its position from before the trim.
                Me.SelectionStart = intSelPos
                MyBase.SelectionLength = 0
            End If
        End If
    End Sub

#End Region
    '
    ' フォーマットパターンチェック
    '
    Private Function FormatCheck(ByVal strValue As String) As String
        ' Returns the value unchanged when each character is one of m_TextMaskArr and ""
        ' otherwise, and returns Nothing for Nothing; repeated letters are accepted.
        Dim blIsMaskError As Boolean = False
        Dim strKeyChar As String
        Dim strMaskChar As String = ""
        FormatCheck = strValue
        Try
            ' 設定得キーマスク文字列
            If strValue Is Nothing Then Exit Function
            '入力マスク文字のみチェック。
            For Each strKeyChar In strValue
                ' Each character starts as an error until some mask entry equals it; one bad
                ' character clears the whole result.
                blIsMaskError = True
                For Each strMaskChar In Me.m_TextMaskArr
                    If strKeyChar = strMaskChar Then
                        blIsMaskError = False
                    End If
                Next
                If blIsMaskError Then
                    FormatCheck = ""
                End If
            Next
            '    
        Catch ex As Exception
            Throw ex
        End Try
        Return FormatCheck
    End Function
    '
    '文字列で最大文字数のチェック
    '(bIsDell 削除による文字列チェックONの場合、削除分の選択长を引かずにチェックする(キーディリートなどの処理))
    '
    Private Function TextLengthCheck(ByVal mText As String, ByRef outKeyChar As String _
                                     , Optional ByVal bIsDel As Boolean = True) As Boolean
        ' Returns True when adding outKeyChar to mText would exceed m_MaxLength.
        Dim intLength As Integer = 0
        Try
            ' With bIsDel False, the control's current selection is first removed from the local
            ' copy of mText, because typing replaces it. Example: MaxLength 5 with "abcde" and two
            ' characters selected gives 3 + 1 = 4 when "x" is typed, so it is accepted.
            If bIsDel = False Then
                Call Me.DeleteSelTxt(mText)
            End If
            If m_IsLengthAsByte Then
                intLength = getByteCount(mText) + getByteCount(outKeyChar)
            Else
                intLength = mText.Length + outKeyChar.Length
            End If
            If intLength > m_MaxLength Then
                TextLengthCheck = True
            Else
                TextLengthCheck = False
            End If
            ' A limit of 0 means unlimited.
            If m_MaxLength = 0 Then
                TextLengthCheck = False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    'マスク文字列対象チェック
    '  扱い文字 # => 数字、記号    9 => 数字　　A => 英字大文字　　a => 英字小文字
    '           H => 半角文字（全角）　　　　   K  半角カナ　　全角　Ｚ
    Private Function IsTextMaskCheck(ByVal KeyChar As Char, ByRef outKeyChar As String) As Boolean
        ' Returns True to reject and False to accept; outKeyChar receives the text to insert,
        ' which may be narrowed, widened or case-changed, or "" on rejection. The order is: no
        ' mask, then line breaks, then spaces, then the mask letters, then the final length check.
        Dim isNotMask As Boolean = False
        Dim regex As System.Text.RegularExpressions.Regex = Nothing
        Dim isWideChar As Boolean = False
        Dim strPattern As String = ""
        Dim MaskChar As String
        Dim strInputChar As String = KeyChar
        Dim cAscCode As Integer
        Dim strKeyChar As String
        Try
            outKeyChar = KeyChar
            ' Without a mask, any character, control characters included, is accepted subject only
            ' to length.
            If m_CustomMask Is Nothing Or m_CustomMask = "" Then
                If Me.TextLengthCheck(MyBase.Text, outKeyChar, False) Then
                    outKeyChar = ""
                    isNotMask = True
                End If
                Return (isNotMask)
            End If
            ''条件つか使用しない必要あり
            If MyBase.Multiline = True And _
               (Control.ModifierKeys And Keys.Control) = Keys.Control Or _
               MyBase.Multiline = True Then
                '
                '対象文字取得
                '改行文字の場合は無条件に改行を行う
                Try
                    ' The enclosing condition is True whenever Multiline is True, since And binds
                    ' before Or and the last term is Multiline alone; line breaks in a multiline
                    ' box then bypass the mask.
                    cAscCode = Asc(KeyChar)
                Catch
                End Try
                ' LF is measured as a CR for the length check, but the original key is handed
                ' back; this check does not subtract the selection.
                If cAscCode = Keys.LineFeed Or cAscCode = m_KEY_ENTER Then
                    If cAscCode = Keys.LineFeed Then
                        outKeyChar = Chr(Keys.Return)
                    End If
                    If Me.TextLengthCheck(MyBase.Text, outKeyChar) Then
                        outKeyChar = ""
                        Return (True)
                    Else
                        outKeyChar = KeyChar
                        Return (False)
                    End If
                End If
            End If
            '
            isWideChar = False
            '
            If Me.getByteCount(strInputChar) = 2 Then
                isWideChar = True
            End If
            ''全角半角ひとまとめ
            '---------------------
            strKeyChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
            ' Allowed spaces skip the mask letters entirely. A full-width space stays full-width
            ' only if the mask contains the full-size letter; otherwise it is narrowed.
            If strKeyChar = Me.m_CONST_HalfSpace And m_IsAllowSpace Then
                isNotMask = False
                '
                If isWideChar Then
                    If Me.getFormatStatus(strFullSizeMask) = False Then
                        outKeyChar = strKeyChar
                    Else
                        outKeyChar = strInputChar
                    End If
                Else
                    outKeyChar = strInputChar
                End If
                'スペース追加で長さチェック
                IsTextMaskCheck = isNotMask
                '
                If Me.TextLengthCheck(MyBase.Text, outKeyChar, False) Then
                    outKeyChar = ""
                    Return (True)
                End If
                Exit Function
            End If
            ' With spaces disallowed, both half-width and full-width spaces are refused.
            If (strKeyChar = Me.m_CONST_HalfSpace Or strKeyChar = Me.m_CONST_FullSpace) And Me.m_IsAllowSpace = False Then
                outKeyChar = ""
                Return (True)
            End If
            '
            For Each MaskChar In Me.m_CustomMask
                isNotMask = True
                strPattern = ""
                Select Case MaskChar
                    ' Digits and the listed symbols. Full-width input is narrowed unless the
                    ' full-size letter is also present, in which case a full-width digit fails the
                    ' regex here.
                    Case strNumSymbol
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                            End If
                        End If
                        strPattern = "^[0-9_\+\-\$\%\\\,\.]+$"
                        '
                    Case strNumericMask '数字
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                            End If
                        End If
                        strPattern = "^[0-9]+$"
                        '
                    Case strAlfaMask '英字大文字
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                            End If
                        Else
                            If Me.getFormatStatus(strHalfAlfaMask) = False Then
                                '小文字→大文字
                                strInputChar = StrConv(strInputChar, VbStrConv.Uppercase, 0)
                            End If
                        End If
                        strPattern = "^[A-Z]+$"
                        '
                    Case strHalfAlfaMask '英字小文字
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                            End If
                        Else
                            If Me.getFormatStatus(strAlfaMask) = False Then
                                '大文字→小文字
                                strInputChar = StrConv(strInputChar, VbStrConv.Lowercase, 0)
                            End If
                        End If
                        strPattern = "^[a-z]+$"
                        '
                    Case strHalfSizeMask '半角文字
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                                If Me.getByteCount(strInputChar) = 1 And _
                                    strInputChar.Length = 1 Then
                                    isNotMask = False
                                    outKeyChar = strInputChar
                                End If
                            Else
                                isNotMask = False
                                outKeyChar = strInputChar
                            End If
                        Else
                            '単純に全角→半角入力を可とする
                            If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                                ' Ctrl is still held during a Ctrl+V paste, so m_IsPasting
                                ' is what lets pasted half-width characters through. Typed
                                ' keys with Ctrl held are refused.
                                If Me.m_IsPasting Then
                                    '貼り付け操作では、パスとする
                                    isNotMask = False
                                    outKeyChar = strInputChar
                                Else
                                    'キー入力時にコントロールキーを押した場合、入力を無効にする
                                    isNotMask = True
                                    outKeyChar = ""
                                End If
                            Else   '全角→半角入力を可とする
                                isNotMask = False
                                outKeyChar = strInputChar
                            End If
                        End If
                        '
                    Case strHalfSizeKatakanaMask '半角カナ
                        If isWideChar Then
                            If Me.getFormatStatus(strFullSizeMask) = False Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Katakana, 0)
                                strInputChar = StrConv(strInputChar, VbStrConv.Narrow, 0)
                            End If
                        End If
                        strPattern = "^[｡-ﾟ]+$"
                        '
                    Case strFullSizeMask 'ZENKAKU
                        If isWideChar Then
                            isNotMask = False
                            outKeyChar = strInputChar
                        Else
                            If m_CustomMask = strFullSizeMask Then
                                strInputChar = StrConv(strInputChar, VbStrConv.Wide, 0)
                                If Me.getByteCount(strInputChar) = 2 And _
                                    strInputChar.Length = 1 Then
                                    isNotMask = False
                                    outKeyChar = strInputChar
                                End If
                            Else
                                isNotMask = True
                            End If
                        End If
                End Select
                '
                If strPattern <> "" Then
                    regex = New System.Text.RegularExpressions.Regex(strPattern)
                    If regex.IsMatch(strInputChar) = False Then
                        isNotMask = True
                    Else
                        isNotMask = False
                        outKeyChar = strInputChar
                    End If
                End If
                '
                ' チェックＯＫ
                If isNotMask = False Then
                    Exit For
                End If
            Next
            '
            'テキストの文字数チェック
            If Me.TextLengthCheck(MyBase.Text, outKeyChar, False) Then
                outKeyChar = ""
                isNotMask = True
            End If
            Return (isNotMask)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    'バイト数を返す
    '
    Private Function getByteCount(ByVal KeyChar As Char) As Integer
        ' Shift_JIS counts ASCII and half-width katakana as 1 byte and full-width characters as 2,
        ' which is what the byte-length mode relies on.
        Try
            getByteCount = (System.Text.Encoding.GetEncoding("Shift_JIS")).GetByteCount(KeyChar)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    Private Function getByteCount(ByVal strKeyChar As String) As Integer
        Try
            getByteCount = (System.Text.Encoding.GetEncoding("Shift_JIS")).GetByteCount(strKeyChar)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function getFormatStatus(ByVal strFormat As String) As Boolean
        Try
            ' InStr is 1-based and returns 0 when the letter is absent, so any positive position
            ' means the mask contains it.
            If InStr(Me.m_CustomMask, strFormat) <= 0 Then
                Return False
            Else
                Return (True)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Protected Sub CopyClipBoard()
        Try
            ' The selected substring goes to the clipboard; the text itself is not changed.
            Windows.Forms.Clipboard.SetDataObject(MyBase.Text.Substring(Me.SelectionStart, _
            MyBase.SelectionLength))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Sub DelCopyClipBoard()
        ' The selection start is saved because assigning the text moves the caret.
        Dim nSelStart As Integer = Me.SelectionStart
        Try
            Call Me.CopyClipBoard()
            ' MyBase.Text is passed ByRef, so VB writes the shortened string back into the
            ' property after the call; in read-only mode nothing is removed, but the copy above
            ' still happens.
            If Me.DeleteSelTxt(MyBase.Text) Then
                Me.SelectionStart = nSelStart
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Sub PasteClipBoard()
        Dim objData As IDataObject
        Dim strText As String
        Dim strMaskText As String
        Dim intWorkCount As Integer
        Dim intStartCount As Integer
        Dim Count As Integer
        Dim pasteText As String
        ' The clipboard text is read before the Try block.
        objData = Windows.Forms.Clipboard.GetDataObject()
        strText = CType(objData.GetData(DataFormats.Text), String)
        Try
            intStartCount = Me.SelectionStart
            intWorkCount = intStartCount
            If strText <> Nothing Then
                '
                'クリップボードのデータをセットする
                strMaskText = MyBase.Text
                ' The selection is removed and written back first, so each character below is
                ' inserted where the selection began.
                Me.DeleteSelTxt(strMaskText)
                MyBase.Text = strMaskText
                If strMaskText Is Nothing Then
                    strMaskText = ""
                End If
                intWorkCount = intStartCount
                '(1)マスク文字チェック
                For Count = 0 To Math.Max(strText.Length - 1, 0)
                    pasteText = ""
                    If Me.IsTextMaskCheck(strText.Chars(Count), pasteText) Then
                    Else
                        '(2)文字列のサイズチェック
                        If Me.TextLengthCheck(strMaskText, pasteText) Then
                            Exit For
                        Else
                            strMaskText = strMaskText.Insert(intWorkCount, pasteText)
                            intWorkCount += pasteText.Length
                        End If
                    End If
                Next
                ' Assigning through Text runs the setter, which clears and refilters the whole
                ' string with getInputString.
                Me.Text = strMaskText
                ' The caret goes just after the pasted part.
                Me.SelectionStart = intWorkCount
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Filters a whole string the same way: rejected characters are dropped, and the first accepted
    ''' character that would overflow ends the result; Nothing or "" gives "".
    ''' </summary>
    Protected Function getInputString(ByVal strValue As String) As String
        Dim strInRetText As String = ""
        Dim strWorkText As String = ""
        getInputString = ""
        Try
            If strValue <> Nothing Then
                For loopCnt As Integer = 0 To strValue.Length - 1
                    strInRetText = ""
                    If Me.IsTextMaskCheck(strValue.Chars(loopCnt), strInRetText) Then
                    Else
                        If Me.TextLengthCheck(strWorkText, strInRetText) Then
                            Exit For
                        Else
                            strWorkText = strWorkText & strInRetText
                        End If
                    End If
                Next
                '
                getInputString = strWorkText
                '
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes SelectionLength characters at SelectionStart from strText and returns True; for
    ''' empty text or a read-only box, it returns False and leaves strText unchanged. It always uses
    ''' the control's selection, so callers pass text aligned with it. Example: "abcdef" with start
    ''' 2 and length 3 gives "abf".
    ''' </summary>
    Protected Function DeleteSelTxt(ByRef strText As String) As Boolean
        Dim nSelStart As Integer
        DeleteSelTxt = False
        Dim loopCnt As Integer
        Dim strCutText As String
        Try
            strCutText = strText
            If strText = Nothing OrElse Me.ReadOnly Then
                Exit Function
            End If
            '
            nSelStart = Me.SelectionStart
            For loopCnt = 0 To MyBase.SelectionLength - 1
                strCutText = strCutText.Remove(nSelStart, 1)
            Next
            strText = strCutText
            DeleteSelTxt = True
            '
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Keeps the longest prefix that fits m_MaxLength, counted in characters or Shift_JIS bytes; a
    ''' limit of 0 keeps everything and Nothing gives "".
    ''' </summary>
    Protected Function TrimText(ByRef strText As String) As String
        TrimText = ""
        Dim strKeyChar As String = ""
        Dim strRetText As String = ""
        Dim intLength As Integer = 0
        Try
            TrimText = strText
            If strText Is Nothing Then
                TrimText = ""
            End If
            intLength = 0
            For intLoop As Integer = 0 To TrimText.Length - 1
                If Me.m_IsLengthAsByte Then
                    intLength += Me.getByteCount(TrimText.Chars(intLoop))
                Else
                    intLength += 1
                End If
                ' The first character that overflows ends the scan, even if later characters are
                ' shorter. Example in byte mode: MaxLength 5 and "ab漢字c" keep "ab漢", because 1 + 1
                ' + 2 = 4 and the next character reaches 6.
                If Me.m_MaxLength <> 0 AndAlso intLength > Me.m_MaxLength Then
                    Exit For
                Else
                    strKeyChar = TrimText.Chars(intLoop)
                End If
                strRetText = strRetText & strKeyChar
            Next
            TrimText = strRetText
            '
        Catch ex As Exception
            Throw ex
        End Try
        '
    End Function
    '
    ' Message - 最大入力文字数
    '
    Protected Sub MessageBoxShow(ByRef strMsg As String, ByVal strTitle As String)
        Try
            ' Called from the Format setter in the designer to report a rejected mask.
            MsgBox(strMsg, MsgBoxStyle.Exclamation, strTitle)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub mContextMenu_Opening(ByVal sender As System.Object, _
    ByVal e As System.ComponentModel.CancelEventArgs) _
    Handles m_ContextMenu.Opening
        Dim intCount As Integer
        Dim objData As IDataObject
        Dim strText As String
        ' The clipboard is read before the ShowContextMenu check; strText stays Nothing when there
        ' is no data object or no text.
        objData = Windows.Forms.Clipboard.GetDataObject()
        If objData IsNot Nothing Then strText = CType(objData.GetData(DataFormats.Text), String)
        ' コンテキストメニュー表示をしない
        Try
            If Me.m_IsShowContextMenu = False Then
                e.Cancel = True
                Exit Sub
            End If
            ' Everything is disabled first, the separator at index 4 included, and each item is
            ' then enabled by state.
            For intCount = meMenu.meCut To meMenu.meAllSel
                Me.m_ContextMenu.Items(intCount).Enabled = False
            Next
            ' Cut, copy and delete need a selection; cut and delete stay enabled in read-only
            ' mode, but ItemClicked checks ReadOnly before acting.
            If MyBase.SelectionLength <> 0 Then
                Me.m_ContextMenu.Items(meMenu.meCut).Enabled = True
                Me.m_ContextMenu.Items(meMenu.meCopy).Enabled = True
                Me.m_ContextMenu.Items(meMenu.meDel).Enabled = True
            End If
            '貼り付け
            If strText IsNot Nothing Then
                Me.m_ContextMenu.Items(meMenu.mePaste).Enabled = True
            End If
            ' Select-all is offered only when there is text and it is not already fully selected.
            If MyBase.TextLength <> 0 And MyBase.SelectionLength <> MyBase.TextLength Then
                Me.m_ContextMenu.Items(meMenu.meAllSel).Enabled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mContextMenu_ItemClicked(ByVal sender As System.Object, _
    ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) _
    Handles m_ContextMenu.ItemClicked
        Dim strText As String = ""
        '
        Try
            ' Dispatch is by caption, matching the constants used when the menu was built.
            Select Case e.ClickedItem.Text
                Case Me.m_CONSTsCut
                    If MyBase.ReadOnly = False Then
                        Me.DelCopyClipBoard()
                    End If
                    Exit Sub
                Case Me.m_CONSTsCopy
                    Me.CopyClipBoard()
                    Exit Sub
                Case Me.m_CONSTsPaste
                    If MyBase.ReadOnly = False Then
                        Me.PasteClipBoard()
                    End If
                    Exit Sub
                Case Me.m_CONSTsDel
                    If MyBase.ReadOnly = False Then
                        ' The shortened text is written to the base first and then through Text,
                        ' whose setter refilters it under the mask and limit.
                        strText = MyBase.Text
                        Me.DeleteSelTxt(strText)
                        MyBase.Text = strText
                        Me.Text = strText
                    End If
                    Exit Sub
                Case Me.m_CONSTsAllSel
                    Me.SelectAll()
                    Exit Sub
            End Select
        Catch ex As Exception
        End Try

    End Sub


    '
    ' --------------------------------------------------------
    ' Desc : IME変換をオンにする、変換中に発生するとまずそうなイベントを発生させない設定
    '-----------------------------------------------------------
    '
    Private Sub setImmConversionMode()
        ' The -1 sentinels let the release at the end run only when both the handle and the
        ' context were obtained.
        Dim hIMC As Integer = -1 'HIMC
        Dim hWnd As Integer = -1 'HWND
        Dim hRetValue As Integer
        Dim lngConversion As Integer = 0
        Dim lngSentence As Integer = 0
        Try
            ' The stored ImeMode is pushed to the base on each entry before Imm32 adjusts the
            ' details.
            MyBase.ImeMode = Me.ImeMode
            '
            hWnd = Me.Handle.ToInt32
            hIMC = ImmGetContext(hWnd)
            '
            'IMEコンテキストが存在しない(ターミナルサービス対応)
            If hIMC = 0 Then
                Exit Sub
            End If
            '
            'IMEの状態チェック
            hRetValue = ImmGetOpenStatus(hIMC)
            ' A closed IME is opened first; if that fails, the rest is skipped, but Exit Try still
            ' reaches the release below.
            If hRetValue = 0 Then
                'IMEがオフの時はオンにする(OpenStatus=True)
                hRetValue = ImmSetOpenStatus(hIMC, 1)
                If hRetValue = 0 Then
                    Exit Try
                End If
            End If
            '
            'IMEの状態に従いモードをセット
            hRetValue = ImmGetConversionStatus(hIMC, lngConversion, lngSentence)
            ' The current conversion and sentence modes are read, so modes not handled below keep
            ' their conversion bits.
            If hRetValue = 0 Then
                Exit Try
            End If

            ' Hiragana gives 1 Or 8 = 9, full-width katakana 11, half-width katakana 3, full-width
            ' alphanumeric 8 and half-width alphanumeric 0.
            Select Case Me.ImeMode
                Case ImeMode.On
                    'IMEをオン
                    hRetValue = ImmSetOpenStatus(hIMC, 1)

                Case ImeMode.Off
                    'IMEオフの時はIMEをオフにする
                    hRetValue = ImmSetOpenStatus(hIMC, 0)
                    ' Off closes the IME and leaves its conversion status untouched.
                    Exit Try
                Case ImeMode.Disable
                    ' Disable detaches any input context from the window; the context fetched
                    ' above is still released afterward.
                    ImmAssociateContext(hWnd, 0)
                    Exit Try

                Case ImeMode.Hiragana
                    'ひらがな
                    lngConversion = mnIME_CMODE_NATIVE Or mnIME_CMODE_FULLSHAPE

                Case ImeMode.Katakana
                    '全角カタカナ
                    lngConversion = mnIME_CMODE_NATIVE Or mnIME_CMODE_KATAKANA Or mnIME_CMODE_FULLSHAPE

                Case ImeMode.KatakanaHalf
                    '半角カタカナ
                    lngConversion = mnIME_CMODE_NATIVE Or mnIME_CMODE_KATAKANA

                Case ImeMode.AlphaFull
                    '全角英数
                    lngConversion = mnIME_CMODE_ALPHANUMERIC Or mnIME_CMODE_FULLSHAPE

                Case ImeMode.Alpha
                    '半角英数
                    lngConversion = mnIME_CMODE_ALPHANUMERIC
            End Select

            '　IMEの状態に従い変換のON/OFFを設定
            If m_ImeStatus = geImeConvertStatus.gnConvertOn Then
                ' The sentence mode is replaced outright rather than combined with the bits read
                ' earlier.
                lngSentence = mnIME_SMODE_PHRASEPREDICT
            Else
                lngSentence = mnIME_SMODE_NONE
            End If

            'ＩＭＥのステータスに基づいて変換を制御する
            hRetValue = ImmSetConversionStatus(hIMC, lngConversion, lngSentence)

        Catch ex As Exception
        Finally
        End Try
        ' Runs after End Try, so every Exit Try path releases the context; the early Exit Sub for
        ' a zero context skips it.
        If hWnd <> -1 And hIMC <> -1 Then
            hRetValue = ImmReleaseContext(hWnd, hIMC)
        End If
    End Sub
    '
    ' ダイアログのプロパティ設定
    '
    Private Sub setDialogProperty(ByVal value As Galvito.Window.Forms.RWProperty)
        ' The incoming object becomes the snapshot. Each differing field is then applied through
        ' its public setter, which writes the value back into that same object.
        Try
            Me.m_PropValue = value
            ' XPropValue applies an object only while DialogResult is OK, so marking it Cancel makes
            ' a repeated assignment do nothing.
            Me.m_PropValue.DialogResult = RWProperty.geDialogResult.Cancel
            ' Format is applied before Text, and its setter may clear the text; Text comes last,
            ' so its comparison sees that result and refilters the new value under the new mask
            ' and limit.
            If Me.m_PropValue.C02_Format <> Me.m_CustomMask Then
                Me.Format = Me.m_PropValue.C02_Format
            End If
            If Me.m_PropValue.C02_HighlightText <> Me.m_IsHighlightText Then
                Me.HighlightText = Me.m_PropValue.C02_HighlightText
            End If
            If Me.m_PropValue.C02_AllowSpace <> Me.m_IsAllowSpace Then
                Me.AllowSpace = Me.m_PropValue.C02_AllowSpace
            End If
            If Me.m_PropValue.C02_MaxLength <> Me.m_MaxLength Then
                Me.MaxLength = Me.m_PropValue.C02_MaxLength
            End If
            If Me.m_PropValue.C02_LengthAsByte <> Me.m_IsLengthAsByte Then
                Me.LengthAsByte = Me.m_PropValue.C02_LengthAsByte
            End If
            If Me.m_PropValue.C02_ShowContextMenu <> Me.m_IsShowContextMenu Then
                Me.ShowContextMenu = Me.m_PropValue.C02_ShowContextMenu
            End If
            If Me.m_PropValue.C02_ImeMode <> Me.m_ImeMode Then
                Me.ImeMode = Me.m_PropValue.C02_ImeMode
            End If
            If Me.m_PropValue.C02_IMEStatus <> Me.m_ImeStatus Then
                Me.IMEStatus = CType(Me.m_PropValue.C02_IMEStatus, geImeConvertStatus)
            End If
            ' The text is reassigned only when it differs, so an unchanged value does not go
            ' through another clear and refilter.
            If Me.m_PropValue.C02_Text <> MyBase.Text Then
                Me.Text = Me.m_PropValue.C02_Text
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
