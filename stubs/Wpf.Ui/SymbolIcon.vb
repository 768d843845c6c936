' Ersatz für die Symbole von WPF-UI (Wpf.Ui.Controls.SymbolRegular und SymbolIcon): die Symbole,
' die WelvoVio nennt, jeweils mit dem passenden Zeichen der Windows-Symbolschrift als Wert.
Imports System.Windows
Imports System.Windows.Media

Namespace Controls

    Public Enum SymbolRegular
        ApplicationCheckmark16 = &HE71D
        ArrowClockwise24 = &HE72C
        ArrowDownload24 = &HE896
        ArrowEnterLeft20 = &HE751
        ArrowLeft24 = &HE72B
        ArrowReset24 = &HE7A7
        ArrowRight24 = &HE72A
        Checkmark24 = &HE73E
        CheckmarkCircle48 = &HE930
        ChevronLeft24 = &HE76B
        ChevronRight24 = &HE76C
        Clock24 = &HE823
        Desktop24 = &HE7F4
        Document24 = &HE8A5
        DocumentAdd24 = &HE8E5
        DocumentText16 = &HE7C3
        Filter24 = &HE71C
        Folder24 = &HE8B7
        FolderOpen24 = &HE838
        Image24 = &HE91B
        Location16 = &HE81D
        Location24 = &HE81D
        Mail24 = &HE715
        OpenFolder24 = &HE8DA
        Search24 = &HE721
        Server24 = &HE968
        Settings24 = &HE713
        TuneOff16 = &HE9E9
        Video24 = &HE714
    End Enum

    ''' <summary>Zeigt ein Symbol als Zeichen der Windows-Symbolschrift.</summary>
    Public Class SymbolIcon
        Inherits System.Windows.Controls.TextBlock

        Public Shared ReadOnly SymbolProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Symbol), GetType(SymbolRegular), GetType(SymbolIcon),
                                        New PropertyMetadata(CType(0, SymbolRegular),
                                                             Sub(d, e) CType(d, SymbolIcon).Text = ChrW(CInt(e.NewValue))))

        Public Sub New()
            FontFamily = New FontFamily("Segoe Fluent Icons, Segoe MDL2 Assets")
        End Sub

        Public Property Symbol As SymbolRegular
            Get
                Return CType(GetValue(SymbolProperty), SymbolRegular)
            End Get
            Set(value As SymbolRegular)
                SetValue(SymbolProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Macht aus einem Symbolnamen (z. B. Icon="ChevronLeft24") oder einem SymbolRegular ein
        ''' SymbolIcon; alles andere bleibt, wie es ist.
        ''' </summary>
        Friend Shared Function FromSymbol(d As DependencyObject, value As Object) As Object
            Dim symbol As SymbolRegular
            If TypeOf value Is SymbolRegular Then Return New SymbolIcon With {.Symbol = CType(value, SymbolRegular)}
            If TypeOf value Is String AndAlso [Enum].TryParse(CStr(value), symbol) Then Return New SymbolIcon With {.Symbol = symbol}
            Return value
        End Function
    End Class

End Namespace
