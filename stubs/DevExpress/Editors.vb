' Stands in for the DevExpress WinForms editors (XtraEditors): each editor is a working WinForms
' control built on a TextBox, MaskedTextBox, NumericUpDown, CheckBox and Buttons, or painted here
' (the toggle switch).

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors

#Region " Editor settings (Properties) "

    ''' <summary>
    ''' The settings behind an editor. Every change is handed to the owning editor, which shows it
    ''' at once.
    ''' </summary>
    Public Class EditProperties
        Implements ISupportInitialize

        Friend Owner As BaseEdit

        Public Sub New()
            AddHandler Appearance.Changed, Sub() Changed()
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()

        Friend Sub Changed()
            If Owner IsNot Nothing Then Owner.OnPropertiesChanged()
        End Sub

        Protected Sub SetField(Of T)(ByRef Field As T, Value As T)
            Field = Value
            Changed()
        End Sub

        ''' <summary>
        ''' BeginInit does nothing in this stub, so each setting made during designer initialization
        ''' is pushed to the editor as soon as it is set, and EndInit then pushes all of them once
        ''' more. DevExpress instead holds back editor updates until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Changed()
        End Sub
    End Class

    Public Class TextEditProperties
        Inherits EditProperties

        Private PasswordCharValue As Char
        Private AutoHeightValue As Boolean = True

        Public Property PasswordChar As Char
            Get
                Return PasswordCharValue
            End Get
            Set(value As Char)
                SetField(PasswordCharValue, value)
            End Set
        End Property

        ''' <summary>When on, the editor's height follows its font and ignores the height it is given.</summary>
        Public Property AutoHeight As Boolean
            Get
                Return AutoHeightValue
            End Get
            Set(value As Boolean)
                SetField(AutoHeightValue, value)
            End Set
        End Property
    End Class

    Public Class MemoEditProperties
        Inherits TextEditProperties

        Private ReadOnlyValue As Boolean
        Private WordWrapValue As Boolean = True

        Public Property [ReadOnly] As Boolean
            Get
                Return ReadOnlyValue
            End Get
            Set(value As Boolean)
                SetField(ReadOnlyValue, value)
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return WordWrapValue
            End Get
            Set(value As Boolean)
                SetField(WordWrapValue, value)
            End Set
        End Property
    End Class

    Public Class ButtonEditProperties
        Inherits TextEditProperties

        Private ButtonsStyleValue As BorderStyles
        Private TextEditStyleValue As TextEditStyles

        Public Sub New()
            Buttons = New EditorButtonCollection(Me)
        End Sub

        Public ReadOnly Property Buttons As EditorButtonCollection

        Public Property ButtonsStyle As BorderStyles
            Get
                Return ButtonsStyleValue
            End Get
            Set(value As BorderStyles)
                SetField(ButtonsStyleValue, value)
            End Set
        End Property

        ''' <summary>DisableTextEditor stops typing; the text can still be set from code.</summary>
        Public Property TextEditStyle As TextEditStyles
            Get
                Return TextEditStyleValue
            End Get
            Set(value As TextEditStyles)
                SetField(TextEditStyleValue, value)
            End Set
        End Property
    End Class

    Public Class SpinEditProperties
        Inherits ButtonEditProperties

        Private MinValueValue, MaxValueValue As Decimal
        Private IsFloatValueValue As Boolean = True

        Public Property MinValue As Decimal
            Get
                Return MinValueValue
            End Get
            Set(value As Decimal)
                SetField(MinValueValue, value)
            End Set
        End Property

        Public Property MaxValue As Decimal
            Get
                Return MaxValueValue
            End Get
            Set(value As Decimal)
                SetField(MaxValueValue, value)
            End Set
        End Property

        Public Property IsFloatValue As Boolean
            Get
                Return IsFloatValueValue
            End Get
            Set(value As Boolean)
                SetField(IsFloatValueValue, value)
            End Set
        End Property
    End Class

    Public Class TimeSpanEditProperties
        Inherits ButtonEditProperties

        Private AllowEditSecondsValue As Boolean = True

        Public Sub New()
            Mask = New MaskProperties(Me)
        End Sub

        ''' <summary>
        ''' AllowEditDays is stored but never read in this stub, so the editor never shows or
        ''' accepts a days part. In DevExpress it decides whether the days can be edited.
        ''' </summary>
        Public Property AllowEditDays As Boolean = True

        ''' <summary>Used when Mask.EditMask is empty: the editor then shows HH:mm:ss, or HH:mm without seconds.</summary>
        Public Property AllowEditSeconds As Boolean
            Get
                Return AllowEditSecondsValue
            End Get
            Set(value As Boolean)
                SetField(AllowEditSecondsValue, value)
            End Set
        End Property

        Public ReadOnly Property DisplayFormat As New FormatInfo()
        Public ReadOnly Property EditFormat As New FormatInfo()
        Public ReadOnly Property Mask As MaskProperties
    End Class

    ''' <summary>The time pattern typed into a TimeSpanEdit, e.g. "HH:mm".</summary>
    Public Class MaskProperties
        Private ReadOnly Owner As EditProperties
        Private EditMaskValue As String = ""

        Friend Sub New(Owner As EditProperties)
            Me.Owner = Owner
        End Sub

        Public Property EditMask As String
            Get
                Return EditMaskValue
            End Get
            Set(value As String)
                EditMaskValue = If(value, "")
                Owner.Changed()
            End Set
        End Property
    End Class

    Public Class ToggleSwitchProperties
        Inherits EditProperties

        Private OnTextValue As String = "On"
        Private OffTextValue As String = "Off"
        Private GlyphAlignmentValue As HorzAlignment

        Public Property OnText As String
            Get
                Return OnTextValue
            End Get
            Set(value As String)
                SetField(OnTextValue, value)
            End Set
        End Property

        Public Property OffText As String
            Get
                Return OffTextValue
            End Get
            Set(value As String)
                SetField(OffTextValue, value)
            End Set
        End Property

        ''' <summary>Far puts the switch at the right end after the text; otherwise it comes first.</summary>
        Public Property GlyphAlignment As HorzAlignment
            Get
                Return GlyphAlignmentValue
            End Get
            Set(value As HorzAlignment)
                SetField(GlyphAlignmentValue, value)
            End Set
        End Property
    End Class

    Public Class CheckEditProperties
        Inherits EditProperties

        Private CaptionValue As String = ""

        Public Property Caption As String
            Get
                Return CaptionValue
            End Get
            Set(value As String)
                SetField(CaptionValue, value)
            End Set
        End Property

        Public ReadOnly Property CheckBoxOptions As New CheckBoxOptions()
    End Class

    Public Class CheckBoxOptions
        ''' <summary>
        ''' Style is stored but never read here, so the check box always looks like a plain WinForms
        ''' CheckBox. In DevExpress it chooses the drawn check glyph.
        ''' </summary>
        Public Property Style As CheckBoxStyle
    End Class

#End Region

#Region " Editors "

    ''' <summary>
    ''' The common part of all editors: settings, value, appearance and the bordered field that
    ''' hosts the inner WinForms control doing the real editing.
    ''' </summary>
    Public MustInherit Class BaseEdit
        Inherits Control

        Private ReadOnly Props As EditProperties
        Protected Inner As Control

        Public Event EditValueChanged As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or
                     ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            ' The focus goes to the inner control, not to this frame.
            SetStyle(ControlStyles.Selectable, False)
            Props = CreateProperties()
            Props.Owner = Me
        End Sub

        Protected MustOverride Function CreateProperties() As EditProperties

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(100, 24)
            End Get
        End Property

        Public ReadOnly Property Properties As EditProperties
            Get
                Return Props
            End Get
        End Property

        Public MustOverride Property EditValue As Object

        Protected Sub OnEditValueChanged()
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The editor's text is the text of its inner control.</summary>
        Public Overrides Property Text As String
            Get
                Return If(Inner Is Nothing, MyBase.Text, Inner.Text)
            End Get
            Set(value As String)
                If Inner Is Nothing Then MyBase.Text = value Else Inner.Text = value
            End Set
        End Property

        ''' <summary>True for the editors drawn as a bordered text field.</summary>
        Protected Overridable ReadOnly Property IsField As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>True when the height follows the font.</summary>
        Protected Overridable ReadOnly Property FitsFont As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds the control that does the editing. Drags over it are passed on as this editor's own
        ''' drag events, so handlers on the editor see the editor as sender.
        ''' </summary>
        Protected Sub AttachInner(C As Control)
            Inner = C
            C.AllowDrop = AllowDrop
            AddHandler C.DragEnter, Sub(s As Object, e As DragEventArgs) OnDragEnter(e)
            AddHandler C.DragOver, Sub(s As Object, e As DragEventArgs) OnDragOver(e)
            AddHandler C.DragDrop, Sub(s As Object, e As DragEventArgs) OnDragDrop(e)
            AddHandler C.DragLeave, Sub(s As Object, e As EventArgs) OnDragLeave(e)
            Controls.Add(C)
        End Sub

        Public Overrides Property AllowDrop As Boolean
            Get
                Return MyBase.AllowDrop
            End Get
            Set(value As Boolean)
                MyBase.AllowDrop = value
                If Inner IsNot Nothing Then Inner.AllowDrop = value
            End Set
        End Property

        ''' <summary>Shows the current settings; editors extend it to push their own settings to the inner control.</summary>
        Protected Friend Overridable Sub OnPropertiesChanged()
            Dim App As AppearanceObject = Props.Appearance
            Dim Back As Color = If(App.Options.UseBackColor, App.BackColor, Color.Empty)
            Dim Fore As Color = If(App.Options.UseForeColor, App.ForeColor, Color.Empty)
            If IsField Then
                ' A text box cannot show its parent through, so an unset or see-through colour
                ' becomes the window colour.
                If Back.IsEmpty OrElse Back.A < 255 Then Back = SystemColors.Window
                If Fore.IsEmpty Then Fore = SystemColors.WindowText
                If Inner IsNot Nothing Then
                    Inner.BackColor = Back
                    Inner.ForeColor = Fore
                End If
            ElseIf Fore.IsEmpty AndAlso Back.A = 255 AndAlso Back.GetBrightness() < 0.5F Then
                ' With no skin to pick the text colour, a dark background gets light text.
                Fore = Color.White
            End If
            If Back.IsEmpty Then ResetBackColor() Else BackColor = Back
            If Fore.IsEmpty Then ResetForeColor() Else ForeColor = Fore
            Dim F As Font = If(App.Options.UseFont AndAlso App.Font IsNot Nothing, App.Font, WindowsFormsSettings.DefaultFont)
            If F Is Nothing Then ResetFont() Else Font = F
            If FitsFont Then Height = FitHeight()
            PerformLayout()
            Invalidate(True)
        End Sub

        Private Function FitHeight() As Integer
            Return Font.Height + 10
        End Function

        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            If Props IsNot Nothing AndAlso FitsFont Then height = FitHeight()
            MyBase.SetBoundsCore(x, y, width, height, specified)
        End Sub

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            If Props IsNot Nothing AndAlso FitsFont Then Height = FitHeight()
        End Sub

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            LayoutParts()
        End Sub

        ''' <summary>The area inside the border where the text part goes.</summary>
        Protected Overridable Function TextArea() As Rectangle
            Return New Rectangle(4, 1, Math.Max(0, Width - 8), Math.Max(0, Height - 2))
        End Function

        Protected Overridable Sub LayoutParts()
            If Inner Is Nothing Then Exit Sub
            If Not IsField Then
                Inner.Bounds = ClientRectangle
            ElseIf TypeOf Inner Is TextBoxBase AndAlso CType(Inner, TextBoxBase).Multiline Then
                Inner.SetBounds(4, 3, Math.Max(0, Width - 5), Math.Max(0, Height - 4))
            Else
                Dim R As Rectangle = TextArea()
                Inner.SetBounds(R.X, R.Y + (R.Height - Inner.Height) \ 2, R.Width, Inner.Height)
            End If
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If IsField Then
                Using Edge As New Pen(If(ContainsFocus, SystemColors.Highlight, SystemColors.ControlDark))
                    e.Graphics.DrawRectangle(Edge, 0, 0, Width - 1, Height - 1)
                End Using
            End If
        End Sub

        ' The border shows whether the focus is anywhere inside the editor.
        Protected Overrides Sub OnEnter(e As EventArgs)
            MyBase.OnEnter(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' A click on the frame around the text part puts the caret in it.
            If Inner IsNot Nothing AndAlso Inner.CanFocus Then Inner.Focus()
        End Sub
    End Class

    Public Class TextEdit
        Inherits BaseEdit

        Protected ReadOnly Box As TextBoxBase

        Public Sub New()
            Box = CreateBox()
            Box.BorderStyle = BorderStyle.None
            AddHandler Box.TextChanged, Sub() OnEditValueChanged()
            AttachInner(Box)
            OnPropertiesChanged()
        End Sub

        Protected Overrides Function CreateProperties() As EditProperties
            Return New TextEditProperties()
        End Function

        Protected Overridable Function CreateBox() As TextBoxBase
            Return New TextBox()
        End Function

        Public Shadows ReadOnly Property Properties As TextEditProperties
            Get
                Return CType(MyBase.Properties, TextEditProperties)
            End Get
        End Property

        ''' <summary>
        ''' In this stub EditValue always reads back the box's text, so a number set here comes back
        ''' as a string, for example 5 comes back as "5". DevExpress's TextEdit returns the object
        ''' that was set.
        ''' </summary>
        Public Overrides Property EditValue As Object
            Get
                Return Box.Text
            End Get
            Set(value As Object)
                Box.Text = Convert.ToString(value, CultureInfo.CurrentCulture)
            End Set
        End Property

        Protected Overrides ReadOnly Property FitsFont As Boolean
            Get
                Return Properties.AutoHeight
            End Get
        End Property

        Protected Friend Overrides Sub OnPropertiesChanged()
            If TypeOf Box Is TextBox Then CType(Box, TextBox).PasswordChar = Properties.PasswordChar
            MyBase.OnPropertiesChanged()
        End Sub
    End Class

    ''' <summary>A multi-line text box that scrolls.</summary>
    Public Class MemoEdit
        Inherits TextEdit

        Protected Overrides Function CreateProperties() As EditProperties
            Return New MemoEditProperties()
        End Function

        Protected Overrides Function CreateBox() As TextBoxBase
            Return New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
        End Function

        Public Shadows ReadOnly Property Properties As MemoEditProperties
            Get
                Return CType(MyBase.Properties, MemoEditProperties)
            End Get
        End Property

        Protected Overrides ReadOnly Property FitsFont As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Friend Overrides Sub OnPropertiesChanged()
            Dim Memo As TextBox = CType(Box, TextBox)
            Memo.ReadOnly = Properties.ReadOnly
            Memo.WordWrap = Properties.WordWrap
            Memo.ScrollBars = If(Properties.WordWrap, ScrollBars.Vertical, ScrollBars.Both)
            MyBase.OnPropertiesChanged()
        End Sub
    End Class

    ''' <summary>A text box with clickable buttons at its right end; a click raises ButtonClick for that button.</summary>
    Public Class ButtonEdit
        Inherits TextEdit

        Private ButtonControls As List(Of Button)
        Private ShownStyle As BorderStyles

        Public Event ButtonClick As EventHandler(Of ButtonPressedEventArgs)

        Protected Overrides Function CreateProperties() As EditProperties
            Return New ButtonEditProperties()
        End Function

        Public Shadows ReadOnly Property Properties As ButtonEditProperties
            Get
                Return CType(MyBase.Properties, ButtonEditProperties)
            End Get
        End Property

        Protected Friend Overrides Sub OnPropertiesChanged()
            Box.ReadOnly = (Properties.TextEditStyle = TextEditStyles.DisableTextEditor)
            ShowButtons()
            MyBase.OnPropertiesChanged()
        End Sub

        ''' <summary>Makes one Button per visible EditorButton; rebuilt only when the list or its style changed.</summary>
        Private Sub ShowButtons()
            ' TextEdit's constructor gets here before this class's fields are set.
            If ButtonControls Is Nothing Then ButtonControls = New List(Of Button)
            Dim Wanted As List(Of EditorButton) = Properties.Buttons.Where(Function(B) B.Visible).ToList()
            If ShownStyle = Properties.ButtonsStyle AndAlso
                Wanted.SequenceEqual(ButtonControls.Select(Function(B) CType(B.Tag, EditorButton))) Then Exit Sub
            ShownStyle = Properties.ButtonsStyle
            For Each Old As Button In ButtonControls
                Controls.Remove(Old)
                Old.Dispose()
            Next
            ButtonControls.Clear()
            For Each Def As EditorButton In Wanted
                Dim B As New Button With {.Tag = Def, .TabStop = False, .Enabled = Def.Enabled, .Cursor = Cursors.Hand,
                                          .Image = If(Def.ImageOptions Is Nothing, Nothing, Def.ImageOptions.Image)}
                If Properties.ButtonsStyle <> BorderStyles.Default Then
                    B.FlatStyle = FlatStyle.Flat
                    B.FlatAppearance.BorderSize = 0
                End If
                ' The caption or glyph is drawn here, centred and unclipped: Mono leaves out a button
                ' text whose line is taller than the button's text area.
                Dim Glyph As String = ButtonText(Def, Properties.Buttons.IndexOf(Def))
                B.AccessibleName = Glyph
                AddHandler B.Paint, Sub(s As Object, e As PaintEventArgs)
                                        TextRenderer.DrawText(e.Graphics, Glyph, B.Font, B.ClientRectangle, B.ForeColor,
                                                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                                              TextFormatFlags.NoPadding Or TextFormatFlags.NoClipping)
                                    End Sub
                AddHandler B.Click, Sub(s As Object, e As EventArgs)
                                        RaiseEvent ButtonClick(Me, New ButtonPressedEventArgs(CType(CType(s, Button).Tag, EditorButton)))
                                    End Sub
                ButtonControls.Add(B)
                Controls.Add(B)
            Next
            PerformLayout()
        End Sub

        ''' <summary>
        ''' What a button shows when it has no caption and no bitmap. Vector images are not drawn
        ''' here, so a glyph button shows "…" when it comes first (browse) and "×" after that
        ''' (clear), which lets the user tell them apart.
        ''' </summary>
        Private Shared Function ButtonText(Def As EditorButton, Index As Integer) As String
            If Not String.IsNullOrEmpty(Def.Caption) Then Return Def.Caption
            If Def.ImageOptions IsNot Nothing AndAlso Def.ImageOptions.Image IsNot Nothing Then Return ""
            Select Case Def.Kind
                Case ButtonPredefines.Combo
                    Return "▾"
                Case ButtonPredefines.Glyph
                    Return If(Index = 0, "…", "×")
                Case Else
                    Return "…"
            End Select
        End Function

        Private Function ButtonWidth(B As Button) As Integer
            Dim Def As EditorButton = CType(B.Tag, EditorButton)
            Return If(Def.Width > 0, Def.Width, Math.Max(24, Height - 8))
        End Function

        Protected Overrides Function TextArea() As Rectangle
            Dim R As Rectangle = MyBase.TextArea()
            If ButtonControls IsNot Nothing Then R.Width = Math.Max(0, R.Width - ButtonControls.Sum(Function(B) ButtonWidth(B)))
            Return R
        End Function

        Protected Overrides Sub LayoutParts()
            If ButtonControls IsNot Nothing Then
                Dim X As Integer = Width - 1
                For I As Integer = ButtonControls.Count - 1 To 0 Step -1
                    Dim W As Integer = ButtonWidth(ButtonControls(I))
                    X -= W
                    ButtonControls(I).SetBounds(X, 1, W, Math.Max(0, Height - 2))
                Next
            End If
            MyBase.LayoutParts()
        End Sub
    End Class

    ''' <summary>A number with up/down buttons (a NumericUpDown inside the field).</summary>
    Public Class SpinEdit
        Inherits BaseEdit

        ''' <summary>The open range used while no MaxValue above MinValue has been given.</summary>
        Private Const Wide As Decimal = 1000000000000D
        Private ReadOnly Spin As New NumericUpDown With {.BorderStyle = BorderStyle.None, .Minimum = -Wide, .Maximum = Wide}

        Public Sub New()
            AddHandler Spin.ValueChanged, Sub()
                                              ' A click on the up/down arrows focuses the editor too
                                              ' (Mono's arrows neither take the focus nor report the click).
                                              If Control.MouseButtons <> MouseButtons.None AndAlso Not Spin.ContainsFocus Then Spin.Focus()
                                              OnEditValueChanged()
                                          End Sub
            ' Leaving the field takes a typed number as the value (Mono's NumericUpDown can miss it).
            AddHandler Spin.Leave, Sub() TakeTyped()
            AttachInner(Spin)
            OnPropertiesChanged()
        End Sub

        Protected Overrides Function CreateProperties() As EditProperties
            Return New SpinEditProperties()
        End Function

        Public Shadows ReadOnly Property Properties As SpinEditProperties
            Get
                Return CType(MyBase.Properties, SpinEditProperties)
            End Get
        End Property

        ''' <summary>A value outside the range is brought to its nearest end.</summary>
        Public Property Value As Decimal
            Get
                Return Spin.Value
            End Get
            Set(value As Decimal)
                Spin.Value = Math.Min(Math.Max(value, Spin.Minimum), Spin.Maximum)
            End Set
        End Property

        ''' <summary>A typed number, rounded to the shown places, becomes the value; any other text gives way to the value.</summary>
        Private Sub TakeTyped()
            Dim Typed As Decimal
            If Decimal.TryParse(Spin.Text, NumberStyles.Number, CultureInfo.CurrentCulture, Typed) Then Value = Math.Round(Typed, Spin.DecimalPlaces)
            Spin.Text = Spin.Value.ToString("F" & Spin.DecimalPlaces, CultureInfo.CurrentCulture)
        End Sub

        Public Overrides Property EditValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                Me.Value = If(value Is Nothing, 0D, Convert.ToDecimal(value, CultureInfo.InvariantCulture))
            End Set
        End Property

        Protected Overrides ReadOnly Property FitsFont As Boolean
            Get
                Return Properties.AutoHeight
            End Get
        End Property

        Protected Friend Overrides Sub OnPropertiesChanged()
            Dim P As SpinEditProperties = Properties
            Spin.DecimalPlaces = If(P.IsFloatValue, 2, 0)
            ' The limits count once MaxValue is above MinValue, so a value given before the
            ' maximum (as the designer does) is kept.
            Dim Limited As Boolean = P.MaxValue > P.MinValue
            Dim Lo As Decimal = If(Limited, P.MinValue, -Wide)
            Dim Hi As Decimal = If(Limited, P.MaxValue, Wide)
            ' The order keeps Minimum <= Maximum at every step.
            If Lo > Spin.Maximum Then
                Spin.Maximum = Hi
                Spin.Minimum = Lo
            Else
                Spin.Minimum = Lo
                Spin.Maximum = Hi
            End If
            MyBase.OnPropertiesChanged()
        End Sub
    End Class

    ''' <summary>
    ''' A time of day typed as HH:mm into a masked box. EditValue takes a TimeSpan or its text and
    ''' always gives a TimeSpan back.
    ''' </summary>
    Public Class TimeSpanEdit
        Inherits BaseEdit

        ' Typing overwrites the digits, as the box is always full.
        Private ReadOnly Box As New MaskedTextBox With {.BorderStyle = BorderStyle.None, .InsertKeyMode = InsertKeyMode.Overwrite}
        Private TimeValue As TimeSpan
        Private Pattern As String = "HH:mm"
        Private Showing As Boolean

        Public Sub New()
            AddHandler Box.TextChanged, AddressOf Box_TextChanged
            ' Leaving the box puts back the last valid time over a half-typed one.
            AddHandler Box.Leave, Sub() ShowValue()
            AttachInner(Box)
            OnPropertiesChanged()
        End Sub

        Protected Overrides Function CreateProperties() As EditProperties
            Return New TimeSpanEditProperties()
        End Function

        Public Shadows ReadOnly Property Properties As TimeSpanEditProperties
            Get
                Return CType(MyBase.Properties, TimeSpanEditProperties)
            End Get
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return TimeValue
            End Get
            Set(value As Object)
                If TypeOf value Is TimeSpan Then
                    SetTime(CType(value, TimeSpan))
                ElseIf value Is Nothing Then
                    SetTime(TimeSpan.Zero)
                Else
                    SetTime(TimeSpan.Parse(value.ToString(), CultureInfo.InvariantCulture))
                End If
                ShowValue()
            End Set
        End Property

        Protected Overrides ReadOnly Property FitsFont As Boolean
            Get
                Return Properties.AutoHeight
            End Get
        End Property

        Private Sub SetTime(T As TimeSpan)
            If T = TimeValue Then Exit Sub
            TimeValue = T
            OnEditValueChanged()
        End Sub

        Private Sub ShowValue()
            Showing = True
            ' The span is shown as a time of day, so 26:30 (one day, 2:30) shows as 02:30 while
            ' EditValue still holds the full span. DevExpress's TimeSpanEdit can show the days.
            Box.Text = Date.Today.Add(TimeValue).ToString(Pattern, CultureInfo.InvariantCulture)
            Showing = False
        End Sub

        ''' <summary>A complete, valid time typed by the user becomes the value at once.</summary>
        Private Sub Box_TextChanged(sender As Object, e As EventArgs)
            If Showing OrElse Not Box.MaskCompleted Then Exit Sub
            Dim Typed As Date
            If Date.TryParseExact(Box.Text, Pattern, CultureInfo.InvariantCulture, DateTimeStyles.None, Typed) Then
                SetTime(Typed.TimeOfDay)
            End If
        End Sub

        Protected Friend Overrides Sub OnPropertiesChanged()
            Dim P As TimeSpanEditProperties = Properties
            Pattern = If(P.Mask.EditMask <> "", P.Mask.EditMask, If(P.AllowEditSeconds, "HH:mm:ss", "HH:mm"))
            ' Each letter of the pattern takes one digit; every other character is a fixed literal.
            Box.Mask = String.Concat(Pattern.Select(Function(C) If(Char.IsLetter(C), "0", "\" & C)))
            ShowValue()
            MyBase.OnPropertiesChanged()
        End Sub
    End Class

    ''' <summary>An on/off switch painted here; a click or the space bar flips it and raises Toggled.</summary>
    Public Class ToggleSwitch
        Inherits BaseEdit

        Private OnValue As Boolean

        Public Event Toggled As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.Selectable, True)
            Cursor = Cursors.Hand
            OnPropertiesChanged()
        End Sub

        Protected Overrides Function CreateProperties() As EditProperties
            Return New ToggleSwitchProperties()
        End Function

        Public Shadows ReadOnly Property Properties As ToggleSwitchProperties
            Get
                Return CType(MyBase.Properties, ToggleSwitchProperties)
            End Get
        End Property

        Protected Overrides ReadOnly Property IsField As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property IsOn As Boolean
            Get
                Return OnValue
            End Get
            Set(value As Boolean)
                If value = OnValue Then Exit Property
                OnValue = value
                Invalidate()
                RaiseEvent Toggled(Me, EventArgs.Empty)
                OnEditValueChanged()
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return IsOn
            End Get
            Set(value As Object)
                IsOn = value IsNot Nothing AndAlso Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            End Set
        End Property

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Left AndAlso ClientRectangle.Contains(e.Location) Then
                Focus()
                IsOn = Not IsOn
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Space Then
                IsOn = Not IsOn
                e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim G As Graphics = e.Graphics
            Dim H As Integer = Math.Max(10, Math.Min(Height - 4, Font.Height + 2))
            Dim W As Integer = H * 2
            Dim Far As Boolean = Properties.GlyphAlignment = HorzAlignment.Far
            Dim Track As New Rectangle(If(Far, Width - W - 2, 2), (Height - H) \ 2, W, H)
            Dim TextPart As Rectangle = If(Far, New Rectangle(2, 0, Math.Max(0, Track.Left - 10), Height),
                                          New Rectangle(Track.Right + 8, 0, Math.Max(0, Width - Track.Right - 10), Height))
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using Path As New Drawing2D.GraphicsPath()
                Path.AddArc(Track.Left, Track.Top, H, H, 90, 180)
                Path.AddArc(Track.Right - H, Track.Top, H, H, 270, 180)
                Path.CloseFigure()
                Using Fill As New SolidBrush(If(Not Enabled, SystemColors.ControlDark,
                                                If(IsOn, Color.FromArgb(0, 120, 212), Color.FromArgb(150, 150, 150))))
                    G.FillPath(Fill, Path)
                End Using
            End Using
            Dim Knob As Integer = H - 6
            G.FillEllipse(Brushes.White, If(IsOn, Track.Right - 3 - Knob, Track.Left + 3), Track.Top + 3, Knob, Knob)
            TextRenderer.DrawText(G, If(IsOn, Properties.OnText, Properties.OffText), Font, TextPart, ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(G, Rectangle.Inflate(Track, 2, 2))
        End Sub
    End Class

    ''' <summary>A check box with a caption.</summary>
    Public Class CheckEdit
        Inherits BaseEdit

        Private ReadOnly Box As New CheckBox With {.AutoSize = False, .UseMnemonic = False,
                                                   .CheckAlign = ContentAlignment.MiddleLeft, .TextAlign = ContentAlignment.MiddleLeft}

        Public Event CheckedChanged As EventHandler

        Public Sub New()
            AddHandler Box.CheckedChanged, Sub()
                                               RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                                               OnEditValueChanged()
                                           End Sub
            AttachInner(Box)
            OnPropertiesChanged()
        End Sub

        Protected Overrides Function CreateProperties() As EditProperties
            Return New CheckEditProperties()
        End Function

        Public Shadows ReadOnly Property Properties As CheckEditProperties
            Get
                Return CType(MyBase.Properties, CheckEditProperties)
            End Get
        End Property

        Protected Overrides ReadOnly Property IsField As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return Box.Checked
            End Get
            Set(value As Boolean)
                Box.Checked = value
            End Set
        End Property

        Public Overrides Property EditValue As Object
            Get
                Return Checked
            End Get
            Set(value As Object)
                Checked = value IsNot Nothing AndAlso Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            End Set
        End Property

        Protected Friend Overrides Sub OnPropertiesChanged()
            Box.Text = Properties.Caption
            MyBase.OnPropertiesChanged()
        End Sub
    End Class

#End Region

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Ellipsis
        Glyph
        Combo
    End Enum

    Public Enum BorderStyles
        [Default]
        UltraFlat
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
    End Enum

    Public Enum CheckBoxStyle
        [Default]
        SvgCheckBox1
    End Enum

    Public Class EditorButtonImageOptions
        Public Property Image As Image
        Public Property SvgImage As SvgImage
    End Class

    ''' <summary>One button of a ButtonEdit.</summary>
    Public Class EditorButton
        Public Sub New()
            Me.New(ButtonPredefines.Ellipsis)
        End Sub

        Public Sub New(Kind As ButtonPredefines)
            Me.Kind = Kind
        End Sub

        ''' <summary>The designer's full form; the hover/pressed looks, shortcut and tool tips are not used here.</summary>
        Public Sub New(Kind As ButtonPredefines, Caption As String, Width As Integer, Enabled As Boolean, Visible As Boolean,
                       IsLeft As Boolean, ImageOptions As EditorButtonImageOptions, Shortcut As KeyShortcut,
                       Appearance As AppearanceObject, AppearanceHovered As AppearanceObject,
                       AppearancePressed As AppearanceObject, AppearanceDisabled As AppearanceObject,
                       ToolTip As String, Tag As Object, SuperTip As Object, ToolTipAnchor As ToolTipAnchor)
            ' IsLeft is dropped here, so every button is laid out at the right end. In DevExpress
            ' a button with IsLeft set sits at the left end of the editor.
            Me.Kind = Kind
            Me.Caption = Caption
            Me.Width = Width
            Me.Enabled = Enabled
            Me.Visible = Visible
            Me.ImageOptions = ImageOptions
            Me.Tag = Tag
        End Sub

        Public Property Kind As ButtonPredefines
        Public Property Caption As String = ""
        ''' <summary>-1 (or 0) lets the editor size the button.</summary>
        Public Property Width As Integer = -1
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property ImageOptions As New EditorButtonImageOptions()
        Public Property Tag As Object
    End Class

    ''' <summary>The buttons of a ButtonEdit; adding or removing one updates the editor.</summary>
    Public Class EditorButtonCollection
        Inherits Collection(Of EditorButton)

        Private ReadOnly Owner As EditProperties

        Friend Sub New(Owner As EditProperties)
            Me.Owner = Owner
        End Sub

        Public Sub AddRange(Buttons As EditorButton())
            For Each B As EditorButton In Buttons
                Items.Add(B)
            Next
            Owner.Changed()
        End Sub

        Protected Overrides Sub InsertItem(Index As Integer, Item As EditorButton)
            MyBase.InsertItem(Index, Item)
            Owner.Changed()
        End Sub

        Protected Overrides Sub RemoveItem(Index As Integer)
            MyBase.RemoveItem(Index)
            Owner.Changed()
        End Sub

        Protected Overrides Sub SetItem(Index As Integer, Item As EditorButton)
            MyBase.SetItem(Index, Item)
            Owner.Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Owner.Changed()
        End Sub
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs

        Public Sub New(Button As EditorButton)
            Me.Button = Button
        End Sub

        Public ReadOnly Property Button As EditorButton
    End Class

End Namespace
