' Turns match positions into ContentMatch records with a one-line preview and a 1-based line and
' column. BuildMatches takes up to 60 chars of context on each side, clamped to the text bounds.
' It flattens each preview piece through SanitizeOneLine, then sets the position through
' ComputeLineColumn.
Imports System.Text

Public Module MatchContextBuilder
    Private Const ContextChars As Integer = 60 ' we show up to ~60 chars before/after the match

    Public Function BuildMatches(text As String, positions As IEnumerable(Of ContentMatchPosition)) As List(Of ContentMatch)
        Dim list = New List(Of ContentMatch)()
        If String.IsNullOrEmpty(text) Then Return list
        For Each p In positions
            Dim cm As New ContentMatch With {.Offset = p.Offset, .Length = p.Length}
            ' Example: a match at offset 100 of length 5 in a 130-char text gives l = 40, and r is
            ' clamped from 165 down to 130.
            Dim l As Integer = Math.Max(0, p.Offset - ContextChars)
            Dim r As Integer = Math.Min(text.Length, p.Offset + p.Length + ContextChars)
            cm.PreviewBefore = SanitizeOneLine(text.Substring(l, p.Offset - l))
            cm.PreviewMatch = SanitizeOneLine(text.Substring(p.Offset, p.Length))
            cm.PreviewAfter = SanitizeOneLine(text.Substring(p.Offset + p.Length, r - (p.Offset + p.Length)))
            ComputeLineColumn(text, p.Offset, cm)
            list.Add(cm)
        Next
        Return list
    End Function

    Private Sub ComputeLineColumn(text As String, offset As Integer, cm As ContentMatch)
        Dim line As Integer = 1, lastLf As Integer = 0
        For i = 0 To offset - 1
            If text(i) = ControlChars.Lf Then line += 1 : lastLf = i + 1
        Next
        cm.Line = line
        cm.Column = offset - lastLf + 1
    End Sub

    Private Function SanitizeOneLine(s As String) As String
        ' Prevent tab stops in the grid and newlines in tooltips from mangling the display.
        If String.IsNullOrEmpty(s) Then Return ""
        Dim result As New StringBuilder(s.Length)
        For Each ch In s
            Select Case ch
                Case ControlChars.Tab
                    result.Append(" "c)
                Case ControlChars.Lf, ControlChars.Cr
                    result.Append(" "c)
                Case Else
                    If Char.IsControl(ch) Then
                        result.Append("."c)
                    Else
                        result.Append(ch)
                    End If
            End Select
        Next
        Return result.ToString()
    End Function
End Module
