''' <summary>
''' One match found inside a string — character offset and match length, both
''' in code units (so it works directly with FastColoredTextBox / RichTextBox).
''' </summary>
Public Structure ContentMatchPosition
    ''' <summary>
    ''' Zero-based index into the searched string.
    ''' </summary>
    Public Offset As Integer
    Public Length As Integer
End Structure

''' <summary>
''' Returns every match in a string.
''' </summary>
Public Interface IContentMatcher
    ''' <summary>
    ''' Lets callers tell a matcher with nothing to search for from one with no hits.
    ''' </summary>
    ReadOnly Property IsEmpty As Boolean
    Function FindAll(text As String) As IEnumerable(Of ContentMatchPosition)
End Interface

Public Enum SearchMode
    Literal = 0
    Regex = 1
    Wildcard = 2
    BooleanQuery = 3
    Proximity = 4
End Enum
