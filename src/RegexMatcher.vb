' Finds regular-expression matches, building one compiled, culture-invariant Regex with a
' five-second timeout and reusing it for every FindAll call. A null or empty pattern leaves no
' Regex, so the matcher is empty.
Imports System.Text.RegularExpressions

Public NotInheritable Class RegexMatcher
    Implements IContentMatcher

    Private ReadOnly _regex As Regex

    Public Sub New(pattern As String, caseSensitive As Boolean, wholeWord As Boolean)
        If String.IsNullOrEmpty(pattern) Then
            _regex = Nothing
            Return
        End If
        ' The group makes \b bind around all alternatives, so "a|b" becomes \b(?:a|b)\b.
        Dim expr = If(wholeWord, "\b(?:" & pattern & ")\b", pattern)
        Dim opt = RegexOptions.Compiled Or RegexOptions.CultureInvariant
        If Not caseSensitive Then opt = opt Or RegexOptions.IgnoreCase
        _regex = New Regex(expr, opt, TimeSpan.FromSeconds(5))
    End Sub

    Public ReadOnly Property IsEmpty As Boolean Implements IContentMatcher.IsEmpty
        Get
            Return _regex Is Nothing
        End Get
    End Property

    Public Iterator Function FindAll(text As String) As IEnumerable(Of ContentMatchPosition) Implements IContentMatcher.FindAll
        If IsEmpty OrElse String.IsNullOrEmpty(text) Then Exit Function
        For Each m As Match In _regex.Matches(text)
            If m.Length = 0 Then Continue For
            Yield New ContentMatchPosition With {.Offset = m.Index, .Length = m.Length}
        Next
    End Function
End Class
