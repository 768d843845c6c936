' Ersatz für die Steuerelemente von WPF-UI (Wpf.Ui.Controls): FluentWindow, Button, TextBox,
' NumberBox, ToggleSwitch und ProgressRing mit den Eigenschaften, die WelvoVio nutzt. Ihr Aussehen
' kommt aus Resources/Wpf.Ui.xaml (ControlsDictionary) und den Farben des ThemesDictionary.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input

Namespace Controls

    ''' <summary>Farbgebung einer Schaltfläche.</summary>
    Public Enum ControlAppearance
        Primary
        Secondary
        Info
        Light
        Success
        Transparent
    End Enum

    ''' <summary>Fensterhintergrund; der Ersatz zeichnet stets den Hintergrund des Farbschemas.</summary>
    Public Enum WindowBackdropType
        None
        Mica
    End Enum

    Public Enum NumberBoxSpinButtonPlacementMode
        Inline
    End Enum

    ''' <summary>
    ''' Fenster mit Hintergrund und Schrift aus dem Farbschema. Die Titelleiste bleibt die von
    ''' Windows, da die App keine eigene zeichnet; ExtendsContentIntoTitleBar wird nur gehalten.
    ''' </summary>
    Public Class FluentWindow
        Inherits Window

        Public Shared ReadOnly ExtendsContentIntoTitleBarProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ExtendsContentIntoTitleBar), GetType(Boolean), GetType(FluentWindow))

        Public Sub New()
            SetResourceReference(BackgroundProperty, "ApplicationBackgroundBrush")
            SetResourceReference(ForegroundProperty, "TextFillColorPrimaryBrush")
        End Sub

        Public Property ExtendsContentIntoTitleBar As Boolean
            Get
                Return CBool(GetValue(ExtendsContentIntoTitleBarProperty))
            End Get
            Set(value As Boolean)
                SetValue(ExtendsContentIntoTitleBarProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>Schaltfläche mit Farbgebung und einem Symbol vor dem Inhalt.</summary>
    Public Class Button
        Inherits System.Windows.Controls.Button

        Public Shared ReadOnly AppearanceProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Appearance), GetType(ControlAppearance), GetType(Button),
                                        New PropertyMetadata(ControlAppearance.Secondary))
        Public Shared ReadOnly IconProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Icon), GetType(Object), GetType(Button),
                                        New PropertyMetadata(Nothing, Nothing, AddressOf SymbolIcon.FromSymbol))

        Public Property Appearance As ControlAppearance
            Get
                Return CType(GetValue(AppearanceProperty), ControlAppearance)
            End Get
            Set(value As ControlAppearance)
                SetValue(AppearanceProperty, value)
            End Set
        End Property

        ''' <summary>Ein Symbolname oder SymbolRegular wird zu einem <see cref="SymbolIcon"/>.</summary>
        Public Property Icon As Object
            Get
                Return GetValue(IconProperty)
            End Get
            Set(value As Object)
                SetValue(IconProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>Textfeld mit Platzhaltertext und Symbol.</summary>
    Public Class TextBox
        Inherits System.Windows.Controls.TextBox

        Public Shared ReadOnly PlaceholderTextProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(PlaceholderText), GetType(String), GetType(TextBox))
        Public Shared ReadOnly IconProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Icon), GetType(Object), GetType(TextBox),
                                        New PropertyMetadata(Nothing, Nothing, AddressOf SymbolIcon.FromSymbol))

        Public Property PlaceholderText As String
            Get
                Return CStr(GetValue(PlaceholderTextProperty))
            End Get
            Set(value As String)
                SetValue(PlaceholderTextProperty, value)
            End Set
        End Property

        Public Property Icon As Object
            Get
                Return GetValue(IconProperty)
            End Get
            Set(value As Object)
                SetValue(IconProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Zahlenfeld: Value ist Nothing bei leerem Feld. Die Eingabe wird bei Enter oder beim
    ''' Verlassen übernommen und auf Minimum..Maximum begrenzt; Unlesbares zeigt wieder den alten Wert.
    ''' </summary>
    Public Class NumberBox
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Value), GetType(Double?), GetType(NumberBox),
                                        New PropertyMetadata(Nothing, Sub(d, e) CType(d, NumberBox).ShowValue()))
        Public Shared ReadOnly MinimumProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Minimum), GetType(Double), GetType(NumberBox), New PropertyMetadata(Double.MinValue))
        Public Shared ReadOnly MaximumProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Maximum), GetType(Double), GetType(NumberBox), New PropertyMetadata(Double.MaxValue))

        Public Property Value As Double?
            Get
                Return CType(GetValue(ValueProperty), Double?)
            End Get
            Set(value As Double?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Minimum As Double
            Get
                Return CDbl(GetValue(MinimumProperty))
            End Get
            Set(value As Double)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return CDbl(GetValue(MaximumProperty))
            End Get
            Set(value As Double)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        ''' <summary>Wird gehalten; das Feld nimmt Zahlen über die Tastatur an.</summary>
        Public Property SpinButtonPlacementMode As NumberBoxSpinButtonPlacementMode

        Private Sub ShowValue()
            Text = If(Value?.ToString(CultureInfo.CurrentCulture), "")
        End Sub

        Private Sub Commit()
            Dim number As Double
            If String.IsNullOrWhiteSpace(Text) Then
                Value = Nothing
            ElseIf Double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
                Value = Math.Min(Math.Max(number, Minimum), Maximum)
            End If
            ShowValue()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            Commit()
            MyBase.OnLostKeyboardFocus(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.Key = Key.Enter Then Commit()
            MyBase.OnKeyDown(e)
        End Sub
    End Class

    ''' <summary>Ein-/Aus-Schalter; Aussehen als Schiebeschalter aus dem ControlsDictionary.</summary>
    Public Class ToggleSwitch
        Inherits System.Windows.Controls.CheckBox
    End Class

    ''' <summary>Kreisende Fortschrittsanzeige, solange IsIndeterminate gesetzt ist.</summary>
    Public Class ProgressRing
        Inherits System.Windows.Controls.Control

        Public Shared ReadOnly IsIndeterminateProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsIndeterminate), GetType(Boolean), GetType(ProgressRing))

        Public Property IsIndeterminate As Boolean
            Get
                Return CBool(GetValue(IsIndeterminateProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsIndeterminateProperty, value)
            End Set
        End Property
    End Class

End Namespace
