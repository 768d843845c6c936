' Splits text into pieces of at most chunkSize characters. Where possible, each piece ends just
' after a space, line feed or tab near its end.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' Zerlegt langen Text in Chunks von maximal chunkSize Zeichen.
''' </summary>
Public NotInheritable Class TextChunker

    Public Const DefaultChunkSize As Integer = 50000

    Private Sub New()
    End Sub

    ''' <summary>Zerteilt Text in Chunks auf Wortgrenzen (best effort).</summary>
    Public Shared Function Split(text As String, Optional chunkSize As Integer = DefaultChunkSize) As List(Of String)
        Dim chunks As New List(Of String)
        If String.IsNullOrWhiteSpace(text) Then Return chunks

        Dim start As Integer = 0
        While start < text.Length
            Dim len = Math.Min(chunkSize, text.Length - start)
            If start + len < text.Length Then
                ' Searches backward from the window's last character over at most 2000 characters.
                ' With chunkSize 50000 and a space at 49990, len becomes 49991. If nothing is
                ' found past start, the cut stays hard.
                Dim breakAt = text.LastIndexOfAny({" "c, vbLf(0), vbTab(0)}, start + len - 1, Math.Min(len, 2000))
                If breakAt > start Then len = breakAt - start + 1
            End If
            chunks.Add(text.Substring(start, len))
            start += len
        End While

        Return chunks
    End Function

End Class
