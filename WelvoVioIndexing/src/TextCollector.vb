Option Strict On
Option Explicit On

Imports System.Text

''' <summary>
''' Sammelt Text unter einem Zeichenlimit. Sobald das Limit erreicht
''' ist, werden weitere Eingaben verworfen (Append meldet False).
''' </summary>
Public Class TextCollector

    Private ReadOnly _sb As New StringBuilder
    Private ReadOnly _max As Integer

    Public Sub New(maxChars As Integer)
        ' The limit is at least 1, so a zero or negative maxChars still gives a working
        ' collector that fills after one character.
        _max = Math.Max(1, maxChars)
    End Sub

    ''' <summary>True, wenn kein weiterer Text mehr angenommen wird.</summary>
    Public ReadOnly Property IsFull As Boolean
        Get
            Return _sb.Length >= _max
        End Get
    End Property

    ''' <summary>Haengt Text an; gibt False zurueck, sobald voll.</summary>
    Public Function Append(s As String) As Boolean
        ' Empty input changes nothing and only reports whether there is still room.
        If String.IsNullOrEmpty(s) Then Return Not IsFull
        If IsFull Then Return False

        Dim room = _max - _sb.Length
        ' Input that does not fit is cut to the remaining room. For example, with a limit of
        ' 10, 7 stored characters and a 5-character string, 3 characters are kept and False is
        ' returned.
        If s.Length > room Then
            _sb.Append(s, 0, room)
            Return False
        End If
        _sb.Append(s)
        Return True
    End Function

    Public Function AppendLine(s As String) As Boolean
        ' AndAlso adds the line feed only if the text fit completely.
        Return Append(s) AndAlso Append(vbLf)
    End Function

    Public Function ToResult(Optional ocrUsed As Boolean = False) As ExtractionResult
        ' Text that exactly reaches the limit is also reported as truncated.
        Return New ExtractionResult With {
            .Text = _sb.ToString(),
            .OcrUsed = ocrUsed,
            .Truncated = IsFull
        }
    End Function

End Class
