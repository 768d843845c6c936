' Wraps a shared search hit for display and turns its raw fields into ready-to-bind strings and an
' icon. The class stores only the hit, so every property reads it and recomputes its value on each
' access. Size text, type names and icons come from ShellHelper, and the type label comes from
' ResultSorter.
Imports System.Globalization
Imports System.Windows.Media
Imports WelvoVio.Core

''' <summary>ViewModel-Wrapper für einen Suchtreffer (geteiltes Modell in Core).</summary>
Public Class ResultItem

    Public ReadOnly Property Hit As SearchHit

    Sub New(hit As SearchHit)
        ' Sets the backing field of the ReadOnly auto-property, which can only be assigned in the
        ' constructor.
        _Hit = hit
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Hit.Name
        End Get
    End Property

    Public ReadOnly Property Folder As String
        Get
            Return Hit.Folder
        End Get
    End Property

    Public ReadOnly Property Icon As ImageSource
        Get
            Return ShellHelper.GetIcon(Hit.Extension)
        End Get
    End Property

    ''' <summary>Änderungsdatum formatiert für die Anzeige.</summary>
    Public ReadOnly Property ModifiedText As String
        Get
            ' A capture time wins over the modification time, and the camera mark shows which of
            ' the two is displayed.
            If Hit.TakenAt.HasValue Then
                Return "📷 " + Hit.TakenAt.Value.ToString("dd.MM.yyyy HH:mm")
            Else
                Return Hit.Modified.ToString("dd.MM.yyyy HH:mm")
            End If
        End Get
    End Property

    Public ReadOnly Property SizeText As String
        Get
            Return ShellHelper.FormatSize(Hit.Size)
        End Get
    End Property

    Public ReadOnly Property TypeAndSizeText As String
        Get
            Dim typePart = ResultSorter.TypeKey(Hit).ToUpperInvariant()
            ' An empty type key leaves only the size, so the text never starts with a separator.
            Return If(typePart.Length = 0, SizeText, typePart + " · " + SizeText)
        End Get
    End Property

    ''' <summary>Kurzinfos: Ort, Treffer, Qualitätsmarker.</summary>
    Public ReadOnly Property Badges As String
        Get
            Dim bits As New List(Of String)
            If Not String.IsNullOrEmpty(Hit.PlaceName) Then
                ' A place name wins over raw coordinates. The distance uses the current culture
                ' with at most one decimal, so 12.34 becomes "12.3" and 5.0 becomes "5".
                bits.Add("📍 " + Hit.PlaceName + If(Hit.DistanceKm.HasValue, $" ({Hit.DistanceKm.Value:0.#} km)", ""))
            ElseIf Hit.HasLocation Then
                ' Uses the invariant culture so a dot is always the decimal mark and the comma
                ' between latitude and longitude stays unambiguous. This relies on HasLocation
                ' meaning both values are present.
                bits.Add("📍 " + Hit.Latitude.Value.ToString("0.0000", CultureInfo.InvariantCulture) + ", " + Hit.Longitude.Value.ToString("0.0000", CultureInfo.InvariantCulture))
            End If
            If Hit.NameHits > 0 Then bits.Add("Name")
            If Hit.ContentRank > 0 Then bits.Add("Inhalt")
            If Hit.OcrUsed Then bits.Add("OCR")
            If Hit.Status = IndexStatus.NameOnly Then bits.Add("nur Name indexiert")
            If Hit.Status = IndexStatus.Error Then bits.Add("Lesefehler")
            ' With no badges, the result is an empty string.
            Return String.Join(" · ", bits)
        End Get
    End Property

    ''' <summary>Tooltip — Pfad oben, Typname darunter.</summary>
    Public ReadOnly Property ToolTipText As String
        Get
            Return Hit.Path + vbLf + ShellHelper.GetTypeName(Hit.Extension)
        End Get
    End Property

End Class
