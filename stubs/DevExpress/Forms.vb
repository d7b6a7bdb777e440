' Stands in for the DevExpress WinForms form, button and scrolling panel (XtraForm, SimpleButton,
' XtraScrollableControl) and the program-wide editor settings.

Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg

Namespace DevExpress.XtraEditors

    ''' <summary>Program-wide editor settings; new editors, buttons and grids start with DefaultFont.</summary>
    Public NotInheritable Class WindowsFormsSettings
        Private Sub New()
        End Sub

        Public Shared Property DefaultFont As Font
    End Class

    Public Enum FormBorderEffect
        [Default]
        Shadow
    End Enum

    Public Class XtraForm
        Inherits Form

        Public Sub New()
            IconOptions = New FormIconOptions(Me)
        End Sub

        ''' <summary>Kept as given; the window frame is the system's own.</summary>
        Public Property FormBorderEffect As FormBorderEffect

        Public ReadOnly Property IconOptions As FormIconOptions
    End Class

    Public Class FormIconOptions
        Private ReadOnly Owner As Form

        Friend Sub New(Owner As Form)
            Me.Owner = Owner
        End Sub

        ''' <summary>The form's own icon.</summary>
        Public Property Icon As Icon
            Get
                Return Owner.Icon
            End Get
            Set(value As Icon)
                Owner.Icon = value
            End Set
        End Property
    End Class

    ''' <summary>A push button whose Appearance colours and font are applied as they change.</summary>
    Public Class SimpleButton
        Inherits Button

        Public Sub New()
            ImageOptions = New SimpleButtonImageOptions(Me)
            AddHandler Appearance.Changed, Sub() ApplyAppearance()
            ApplyAppearance()
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property ImageOptions As SimpleButtonImageOptions
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel()

        Private Sub ApplyAppearance()
            Dim App As AppearanceObject = Appearance
            ' Unset (or see-through) colours give the system button colours, not the parent's.
            If App.Options.UseBackColor AndAlso App.BackColor.A = 255 Then
                BackColor = App.BackColor
            Else
                BackColor = SystemColors.Control
                UseVisualStyleBackColor = True
            End If
            ForeColor = If(App.Options.UseForeColor AndAlso Not App.ForeColor.IsEmpty, App.ForeColor, SystemColors.ControlText)
            Dim F As Font = If(App.Options.UseFont AndAlso App.Font IsNot Nothing, App.Font, WindowsFormsSettings.DefaultFont)
            If F Is Nothing Then ResetFont() Else Font = F
            Invalidate()
        End Sub
    End Class

    Public Class SimpleButtonImageOptions
        Private ReadOnly Owner As Button

        Friend Sub New(Owner As Button)
            Me.Owner = Owner
        End Sub

        ''' <summary>Shown left of the caption.</summary>
        Public Property Image As Image
            Get
                Return Owner.Image
            End Get
            Set(value As Image)
                Owner.Image = value
                Owner.ImageAlign = ContentAlignment.MiddleLeft
                Owner.TextImageRelation = If(value Is Nothing, TextImageRelation.Overlay, TextImageRelation.ImageBeforeText)
            End Set
        End Property

        ''' <summary>Kept only: vector images are not drawn here.</summary>
        Public Property SvgImage As SvgImage
    End Class

    ''' <summary>A scrolling panel whose Appearance.BackColor is applied as it changes.</summary>
    Public Class XtraScrollableControl
        Inherits Panel

        Public Sub New()
            AddHandler Appearance.Changed, Sub()
                                               If Appearance.Options.UseBackColor Then BackColor = Appearance.BackColor Else ResetBackColor()
                                           End Sub
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
    End Class

End Namespace
