''' <summary>All knobs for a single search invocation.</summary>
Public NotInheritable Class SearchOptions
    Public Property Paths As New List(Of String)
    Public Property FileNamePattern As String = ""
    Public Property ContentPattern As String = ""
    Public Property IncludeExtensions As String = "" ' e.g. "*.cs;*.xml"
    Public Property ExcludePatterns As String = "" ' e.g. "bin;obj;.git" or "*.min.js"
    Public Property Mode As SearchMode = SearchMode.Literal

    Public Property CaseSensitive As Boolean = False
    Public Property WholeWord As Boolean = False
    Public Property Fuzzy As Boolean = False

    Public Property Recursive As Boolean = True
    Public Property SkipBinary As Boolean = True
    Public Property SearchInZip As Boolean = False

    Public Property MaxFileSizeMB As Integer = 256
    ''' <summary>
    ''' Read from the machine each time an instance is constructed.
    ''' </summary>
    Public Property DegreeOfParallelism As Integer = Environment.ProcessorCount

    ''' <summary>
    ''' Nullable so that leaving a bound unset differs from any real date or size.
    ''' </summary>
    Public Property FromDate As DateTime? = Nothing
    Public Property ToDate As DateTime? = Nothing
    Public Property MinSizeBytes As Long? = Nothing
    Public Property MaxSizeBytes As Long? = Nothing

    Public ReadOnly Property HasContentQuery As Boolean
        Get
            ' Any non-empty pattern counts here, including one made only of spaces.
            Return Not String.IsNullOrEmpty(ContentPattern)
        End Get
    End Property
End Class

Public NotInheritable Class ContentMatch
    Public Property Offset As Integer
    Public Property Length As Integer
    Public Property Line As Integer
    Public Property Column As Integer
    ''' <summary>
    ''' The preview is kept in three pieces, the text before, the match itself and the text after,
    ''' so a caller can show the match apart from its context.
    ''' </summary>
    Public Property PreviewBefore As String = ""
    Public Property PreviewMatch As String = ""
    Public Property PreviewAfter As String = ""
End Class

Public NotInheritable Class SearchResult
    Public Property FilePath As String = ""
    Public Property FileName As String = ""
    Public Property DirectoryPath As String = ""
    Public Property Size As Long
    Public Property LastModified As DateTime
    Public Property IsInArchive As Boolean
    Public Property ArchiveEntry As String = ""
    Public Property MatchCount As Integer
    Public Property FirstMatchPreview As String = ""
    Public Property Matches As New List(Of ContentMatch)
End Class

''' <summary>
''' Carries the same counters as SearchSummary, but has the path being worked on in place of the
''' Cancelled and Error outcome fields.
''' </summary>
Public NotInheritable Class SearchProgress
    Public Property FilesScanned As Long
    Public Property FilesMatched As Long
    Public Property BytesRead As Long
    Public Property Elapsed As TimeSpan
    Public Property CurrentPath As String = ""
End Class

Public NotInheritable Class SearchSummary
    Public Property FilesScanned As Long
    Public Property FilesMatched As Long
    Public Property BytesRead As Long
    Public Property Elapsed As TimeSpan
    Public Property Cancelled As Boolean
    ''' <summary>
    ''' The brackets are needed because Error is a Visual Basic keyword; the default is an empty
    ''' string, not Nothing.
    ''' </summary>
    Public Property [Error] As String = ""
End Class
