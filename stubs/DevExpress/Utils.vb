' Stands in for the DevExpress WinForms helper types (appearance, formats, skins and look-and-feel)
' that the program's forms name. There is no skin engine here: the skin calls only keep what they
' are given.

Namespace DevExpress.Utils

    ''' <summary>
    ''' Colours and font of a control part. Setting a colour or the font also turns on its Use flag;
    ''' every change raises Changed so the owning control can repaint itself with the new values.
    ''' </summary>
    Public Class AppearanceObject
        Private BackValue As Color = Color.Empty
        Private ForeValue As Color = Color.Empty
        Private FontValue As Font

        Public Event Changed As EventHandler

        Public Sub New()
            Options = New AppearanceOptions(Me)
        End Sub

        Public ReadOnly Property Options As AppearanceOptions

        Public Property BackColor As Color
            Get
                Return BackValue
            End Get
            Set(value As Color)
                BackValue = value
                Options.UseBack = True
                OnChanged()
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return ForeValue
            End Get
            Set(value As Color)
                ForeValue = value
                Options.UseFore = True
                OnChanged()
            End Set
        End Property

        Public Property Font As Font
            Get
                Return FontValue
            End Get
            Set(value As Font)
                FontValue = value
                Options.UseFontValue = True
                OnChanged()
            End Set
        End Property

        Public Property GradientMode As Drawing2D.LinearGradientMode

        Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Which of the appearance values are used; the others fall back to the control's defaults.</summary>
    Public Class AppearanceOptions
        Private ReadOnly Owner As AppearanceObject
        Friend UseBack, UseFore, UseFontValue As Boolean

        Friend Sub New(Owner As AppearanceObject)
            Me.Owner = Owner
        End Sub

        Public Property UseBackColor As Boolean
            Get
                Return UseBack
            End Get
            Set(value As Boolean)
                UseBack = value
                Owner.OnChanged()
            End Set
        End Property

        Public Property UseForeColor As Boolean
            Get
                Return UseFore
            End Get
            Set(value As Boolean)
                UseFore = value
                Owner.OnChanged()
            End Set
        End Property

        Public Property UseFont As Boolean
            Get
                Return UseFontValue
            End Get
            Set(value As Boolean)
                UseFontValue = value
                Owner.OnChanged()
            End Set
        End Property
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Far
    End Enum

    Public Enum FormatType
        None
        DateTime
    End Enum

    Public Class FormatInfo
        Public Property FormatString As String = ""
        Public Property FormatType As FormatType
    End Class

    Public Enum ToolTipAnchor
        [Default]
    End Enum

    Public Class KeyShortcut
        Public Sub New(Key As Keys)
            Me.Key = Key
        End Sub

        Public ReadOnly Property Key As Keys
    End Class

End Namespace

Namespace DevExpress.Utils.Svg

    ''' <summary>A vector image; nothing here draws it, so buttons that carry one show a text glyph instead.</summary>
    Public Class SvgImage
    End Class

End Namespace

Namespace DevExpress.LookAndFeel

    Public Enum SkinStyle
        WXI
    End Enum

    ''' <summary>The skin a control or the whole program asks for, kept as given.</summary>
    Public Class UserLookAndFeel
        Public Shared ReadOnly Property [Default] As New UserLookAndFeel()

        Public Property SkinName As String = ""
        Public Property PaletteName As String = ""
        Public Property UseDefaultLookAndFeel As Boolean = True

        Public Sub SetSkinStyle(SkinName As String, PaletteName As String)
            Me.SkinName = SkinName
            Me.PaletteName = PaletteName
        End Sub

        Public Sub SetSkinStyle(Style As SkinStyle)
            SkinName = Style.ToString()
            PaletteName = ""
        End Sub
    End Class

End Namespace

Namespace DevExpress.Skins

    Public NotInheritable Class SkinManager
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property FormSkinsEnabled As Boolean

        Public Shared Sub EnableFormSkins()
            _FormSkinsEnabled = True
        End Sub
    End Class

End Namespace
