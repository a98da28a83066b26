''' <summary>
''' Finds every occurrence of a fixed string in text, using ordinal comparison that can ignore case,
''' and lazily yields offset and length pairs. After each hit the search resumes past the whole
''' pattern, so overlaps are skipped: "aa" in "aaa" yields only offset 0. With whole-word on, a hit
''' counts only when neither neighbouring char is a letter, digit or underscore, and text edges
''' count as spaces. A rejected hit still advances by the pattern length. A null pattern is stored
''' as empty, and an empty pattern or text yields nothing.
''' </summary>
Public NotInheritable Class LiteralMatcher
    Implements IContentMatcher

    Private ReadOnly _pattern As String
    Private ReadOnly _comparison As StringComparison
    Private ReadOnly _wholeWord As Boolean

    Public Sub New(pattern As String, caseSensitive As Boolean, wholeWord As Boolean)
        _pattern = If(pattern, "")
        _comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        _wholeWord = wholeWord
    End Sub

    Public ReadOnly Property IsEmpty As Boolean Implements IContentMatcher.IsEmpty
        Get
            Return String.IsNullOrEmpty(_pattern)
        End Get
    End Property

    Private Shared Function IsWholeWordMatch(text As String, offset As Integer, length As Integer) As Boolean
        ' Check only the two bounding chars.
        Dim prev = If(offset = 0, " "c, text(offset - 1))
        Dim [next] = If(offset + length >= text.Length, " "c, text(offset + length))
        Return Not IsWordChar(prev) AndAlso Not IsWordChar([next])
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    Public Iterator Function FindAll(text As String) As IEnumerable(Of ContentMatchPosition) Implements IContentMatcher.FindAll
        If IsEmpty OrElse String.IsNullOrEmpty(text) Then Exit Function
        Dim start As Integer = 0
        While True
            Dim idx As Integer = text.IndexOf(_pattern, start, _comparison)
            If idx < 0 Then Exit Function
            If Not _wholeWord OrElse IsWholeWordMatch(text, idx, _pattern.Length) Then
                Yield New ContentMatchPosition With {.Offset = idx, .Length = _pattern.Length}
            End If
            start = idx + Math.Max(1, _pattern.Length)
        End While
    End Function
End Class
