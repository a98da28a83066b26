' Decides whether a file name passes a list of name patterns given as one string separated by
' semicolons or commas. The constructor splits and trims the list once. IsMatch then tries each
' pattern in order and stops at the first hit. Patterns holding * or ? are matched against the
' whole name. Plain patterns match either as an extension or as a substring.
Imports System.Text.RegularExpressions

Public NotInheritable Class FileNameMatcher
    Private ReadOnly _patterns() As String
    Private ReadOnly _caseSensitive As Boolean
    Private ReadOnly _wildcardFallback As Boolean

    Public Sub New(patterns As String, caseSensitive As Boolean, Optional wildcardFallback As Boolean = False)
        If String.IsNullOrWhiteSpace(patterns) Then
            _patterns = Array.Empty(Of String)()
        Else
            ' For example "*.vb; ,log" yields the two patterns "*.vb" and "log", because blank
            ' pieces are dropped after trimming.
            _patterns = patterns.Split(New Char() {";"c, ","c}).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToArray()
        End If
        _caseSensitive = caseSensitive
        _wildcardFallback = wildcardFallback
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _patterns.Length = 0
        End Get
    End Property

    Public Function IsMatch(fileName As String) As Boolean
        If IsEmpty Then Return True
        Dim comp = If(_caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        For Each pattern In _patterns
            If pattern.Contains("*"c) OrElse pattern.Contains("?"c) Then
                ' Wildcard pattern: * and ? matched against the whole name.
                If Regex.IsMatch(fileName, "^" & SearchEngine.WildcardToRegex(pattern) & "$", If(_caseSensitive, RegexOptions.None, RegexOptions.IgnoreCase)) Then
                    Return True
                End If
            ElseIf _wildcardFallback Then
                ' With the fallback, "txt" and ".txt" both become "*.txt", so a bare word matches
                ' only as the name's extension.
                Dim p = "*." & pattern.TrimStart("."c)
                If Regex.IsMatch(fileName, "^" & SearchEngine.WildcardToRegex(p) & "$", If(_caseSensitive, RegexOptions.None, RegexOptions.IgnoreCase)) Then
                    Return True
                End If
            Else
                If fileName.IndexOf(pattern, comp) >= 0 Then Return True
            End If
        Next
        Return False
    End Function

    Public Function IsAnyMatch(fileName As String) As Boolean
        ' Unlike IsMatch, an empty list matches nothing here.
        If IsEmpty Then Return False
        Return IsMatch(fileName)
    End Function
End Class
