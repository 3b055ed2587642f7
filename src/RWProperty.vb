''' <summary>
''' Settings behind RWText.XPropValue, edited in RWPropertyForm through RWPropertyUIEditor.
''' C01_ members belong to the number control, C02_ to RWText and C03_ to the mask control.
''' </summary>
<Editor(GetType(RWPropertyUIEditor), GetType(UITypeEditor))> _
Public Class RWProperty
    Implements IDisposable
    ''' <summary>
    ''' コントロール種別
    ''' </summary>
    Public Enum geCntlType As Integer
        glNumber = 1
        glText = 2
        glMask = 3
    End Enum
    ''' <summary>
    ''' ダイアログの結果（RWText.XPropValue は OK の値だけを反映する）
    ''' </summary>
    Public Enum geDialogResult As Integer
        OK = 1
        Cancel = 2
    End Enum

    Private m_CntlType As geCntlType

    Public Sub New(ByVal CntlType As geCntlType)
        m_CntlType = CntlType
    End Sub

    <Browsable(False)> _
    Public ReadOnly Property CntlType() As geCntlType
        Get
            Return m_CntlType
        End Get
    End Property

    <Browsable(False)> _
    Public Property DialogResult As Integer = geDialogResult.Cancel
    '
    ' 数値コントロール
    '
    Public Property C01_HighlightText As Boolean
    Public Property C01_Value As Decimal
    Public Property C01_MinValue As Decimal
    Public Property C01_MaxValue As Decimal
    Public Property C01_Format As String = ""
    Public Property C01_DisplayFormat As String = ""
    Public Property C01_ClipMode As MaskFormat
    Public Property C01_ShowContextMenu As Boolean
    '
    ' テキストコントロール（RWText の初期値）
    '
    Public Property C02_AllowSpace As Boolean = True
    Public Property C02_MaxLength As Integer = 50
    Public Property C02_HighlightText As Boolean = True
    Public Property C02_LengthAsByte As Boolean = False
    Public Property C02_Format As String = ""
    Public Property C02_Text As String = ""
    Public Property C02_ShowContextMenu As Boolean = False
    Public Property C02_IMEStatus As Integer = RWText.geImeConvertStatus.gnConvertOn
    Public Property C02_ImeMode As ImeMode = ImeMode.NoControl
    '
    ' マスクコントロール
    '
    Public Property C03_Format As String = ""
    Public Property C03_HighlightText As Boolean
    Public Property C03_AllowSpace As Boolean
    Public Property C03_ClipMode As MaskFormat
    Public Property C03_ShowContextMenu As Boolean
    Public Property C03_ImeMode As ImeMode
    Public Property C03_PromptChar As Char

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Holds no resources of its own.
    End Sub
End Class
