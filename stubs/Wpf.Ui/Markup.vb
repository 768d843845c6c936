' Ersatz für die Markup-Typen von WPF-UI (Wpf.Ui.Markup): die Markuperweiterung {ui:SymbolIcon …}
' und die beiden Ressourcenwörterbücher, die eine Anwendung in Application.xaml einbindet.
Imports System.Windows
Imports System.Windows.Markup
Imports Wpf.Ui.Controls

Namespace Markup

    ''' <summary>{ui:SymbolIcon Search24} liefert ein <see cref="SymbolIcon"/> mit diesem Symbol.</summary>
    <MarkupExtensionReturnType(GetType(SymbolIcon))>
    Public Class SymbolIconExtension
        Inherits MarkupExtension

        Public Sub New(symbol As SymbolRegular)
            Me.Symbol = symbol
        End Sub

        <ConstructorArgument("symbol")>
        Public Property Symbol As SymbolRegular

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New SymbolIcon With {.Symbol = Symbol}
        End Function
    End Class

    ''' <summary>Die Farben (Pinsel) des hellen oder dunklen Schemas, je nach Einstellung von Windows.</summary>
    Public Class ThemesDictionary
        Inherits ResourceDictionary

        Public Sub New()
            Source = New Uri("pack://application:,,,/Wpf.Ui;component/Resources/Theme/" &
                             If(Appearance.ApplicationThemeManager.SystemUsesLightTheme(), "Light", "Dark") & ".xaml")
        End Sub
    End Class

    ''' <summary>Die Stile der Steuerelemente und die Textstile.</summary>
    Public Class ControlsDictionary
        Inherits ResourceDictionary

        Public Sub New()
            Source = New Uri("pack://application:,,,/Wpf.Ui;component/Resources/Wpf.Ui.xaml")
        End Sub
    End Class

End Namespace
