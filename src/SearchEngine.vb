' Searches folders in parallel for files that pass size, date, extension, exclusion and name
' filters and, when a content pattern is given, contain matches. SearchAsync runs Run on the
' thread pool; Run builds the matchers, streams files lazily from EnumerateAllFiles and
' EnumerateFolderFiles into Parallel.ForEach, and hands each one to ProcessFile. The three
' counters are shared by all worker threads and the progress timer, so they are only touched
' through Interlocked. ResultFound and Progress fire on worker or timer threads, possibly at the
' same time; Finished fires once at the end of Run, whether it completed, failed or was cancelled.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks

Public NotInheritable Class SearchEngine
    Public Event ResultFound As EventHandler(Of SearchResult)
    Public Event Progress As EventHandler(Of SearchProgress)
    Public Event Finished As EventHandler(Of SearchSummary)

    ''' <summary>
    ''' Counts every file handed to ProcessFile, before any filter runs.
    ''' </summary>
    Private _scanned As Long
    ''' <summary>
    ''' Counts only files for which ResultFound was raised.
    ''' </summary>
    Private _matched As Long
    ''' <summary>
    ''' Sum of the lengths of files whose text was read for content matching.
    ''' </summary>
    Private _bytesRead As Long
    ''' <summary>
    ''' Kept after the search stops, so Elapsed still reports the final duration.
    ''' </summary>
    Private _searchStopwatch As Stopwatch

    Public ReadOnly Property Scanned As Long
        Get
            Return Interlocked.Read(_scanned)
        End Get
    End Property

    Public ReadOnly Property Matched As Long
        Get
            Return Interlocked.Read(_matched)
        End Get
    End Property

    Public ReadOnly Property Elapsed As TimeSpan
        Get
            Dim sw = _searchStopwatch
            If sw Is Nothing Then Return TimeSpan.Zero
            Return sw.Elapsed
        End Get
    End Property

    Public Function SearchAsync(options As SearchOptions, ct As CancellationToken) As Task
        ' If the token is already cancelled when Task.Run starts, Run never executes and Finished
        ' is not raised.
        Return Task.Run(Sub() Run(options, ct), ct)
    End Function

    Private Sub Run(options As SearchOptions, ct As CancellationToken)
        Log.Write("SearchEngine.Run: start")
        Interlocked.Exchange(_scanned, 0)
        Interlocked.Exchange(_matched, 0)
        Interlocked.Exchange(_bytesRead, 0)
        Dim sw = Stopwatch.StartNew()
        ' Published so the Elapsed property can read the clock while the search is still running.
        _searchStopwatch = sw
        Dim summary As New SearchSummary()

        Dim progressTimer As System.Threading.Timer = Nothing
        Try
            ' Built inside the Try, so an invalid pattern ends the search with its error.
            Dim contentMatcher As IContentMatcher = BuildContentMatcher(options)
            Dim nameMatcher As New FileNameMatcher(options.FileNamePattern, options.CaseSensitive, False)
            Dim includeMatcher As New FileNameMatcher(options.IncludeExtensions, False, True)
            Dim excludeMatcher As New FileNameMatcher(options.ExcludePatterns, False, True)

            ' The first tick comes after 100 ms and then one every 100 ms on a timer thread; the
            ' stopwatch is passed as state for the elapsed time.
            progressTimer = New System.Threading.Timer(AddressOf OnProgressTick, sw, 100, 100)

            Dim parOpts As New ParallelOptions With {
                .CancellationToken = ct,
                .MaxDegreeOfParallelism = Math.Max(1, options.DegreeOfParallelism)
            }

            Dim files As IEnumerable(Of FileInfo) = EnumerateAllFiles(options, ct)

            Log.Write($"SearchEngine.Run: paths={options.Paths.Count} recursive={options.Recursive} DoP={parOpts.MaxDegreeOfParallelism}")

            Parallel.ForEach(files, parOpts,
                Sub(fi)
                    ' Files still queued after cancellation are skipped quietly instead of being
                    ' processed.
                    If ct.IsCancellationRequested Then Return
                    Try
                        ProcessFile(fi, options, nameMatcher, includeMatcher, excludeMatcher, contentMatcher, ct)
                    Catch ex As OperationCanceledException
                        ' Cancellation is rethrown so it leaves the loop, while any other error on
                        ' a single file is dropped and the search moves on to the next file.
                        Throw
                    Catch
                    End Try
                End Sub)

        Catch ex As OperationCanceledException
            ' Parallel.ForEach raises this when the token in parOpts is cancelled.
            summary.Cancelled = True
        Catch ex As Exception
            ' For example, an invalid content regex ends the search here, and its message goes
            ' into the summary.
            summary.[Error] = ex.Message
        Finally
            progressTimer?.Dispose()
            sw.Stop()
            summary.FilesScanned = Interlocked.Read(_scanned)
            summary.FilesMatched = Interlocked.Read(_matched)
            summary.BytesRead = Interlocked.Read(_bytesRead)
            summary.Elapsed = sw.Elapsed
            ' Cancellation can also end the loop with no exception, through the early returns in
            ' the loop body and the file enumerator, so the token is checked as well.
            If ct.IsCancellationRequested Then summary.Cancelled = True
            RaiseEvent Finished(Me, summary)
        End Try
    End Sub

    Private Sub OnProgressTick(state As Object)
        Dim sw = CType(state, Stopwatch)
        RaiseEvent [Progress](Me, New SearchProgress() With {
            .FilesScanned = Interlocked.Read(_scanned),
            .FilesMatched = Interlocked.Read(_matched),
            .BytesRead = Interlocked.Read(_bytesRead),
            .Elapsed = sw.Elapsed
        })
    End Sub

    Private Sub ProcessFile(fi As FileInfo, options As SearchOptions,
                            nameMatcher As FileNameMatcher,
                            includeMatcher As FileNameMatcher, excludeMatcher As FileNameMatcher,
                            contentMatcher As IContentMatcher, ct As CancellationToken)
        ' Counted before filtering, so Scanned includes files that are later rejected.
        Interlocked.Increment(_scanned)

        If options.MinSizeBytes.HasValue AndAlso fi.Length < options.MinSizeBytes.Value Then Return
        If options.MaxSizeBytes.HasValue AndAlso fi.Length > options.MaxSizeBytes.Value Then Return
        If options.FromDate.HasValue AndAlso fi.LastWriteTime < options.FromDate.Value Then Return
        If options.ToDate.HasValue AndAlso fi.LastWriteTime > options.ToDate.Value Then Return
        ' An empty include list lets every extension through, while an empty exclude list rejects
        ' nothing.
        If Not includeMatcher.IsEmpty AndAlso Not includeMatcher.IsMatch(fi.Name) Then Return
        If Not excludeMatcher.IsEmpty AndAlso excludeMatcher.IsMatch(fi.Name) Then Return
        If Not nameMatcher.IsMatch(fi.Name) Then Return

        Dim contentMatches As List(Of ContentMatch) = Nothing

        If Not contentMatcher.IsEmpty Then
            Dim text As String = Nothing
            ' The limit is computed in Long because of 1024L; for example, 10 MB gives 10 × 1024 ×
            ' 1024 = 10,485,760 bytes.
            Dim maxSize = options.MaxFileSizeMB * 1024L * 1024L
            ' When the read fails, the file is too large, or it is judged binary, the file is
            ' dropped without adding to _bytesRead.
            If Not FileContentReader.TryReadAllText(fi.FullName, maxSize, options.SkipBinary, text) Then Return
            ' Adds the file's length on disk, not the length of the decoded text.
            Interlocked.Add(_bytesRead, fi.Length)

            Dim hits = contentMatcher.FindAll(text)
            contentMatches = MatchContextBuilder.BuildMatches(text, hits)
            ' A content search with no hits produces no result for this file.
            If contentMatches.Count = 0 Then Return
        End If

        Dim result As New SearchResult() With {
            .FilePath = fi.FullName,
            .FileName = fi.Name,
            .DirectoryPath = If(fi.DirectoryName, ""),
            .Size = fi.Length,
            .LastModified = fi.LastWriteTime,
            .IsInArchive = False
        }

        ' When there is no content pattern, the file matches on its name filters alone and gets
        ' MatchCount 0.
        If contentMatches IsNot Nothing AndAlso contentMatches.Count > 0 Then
            result.Matches = contentMatches
            result.MatchCount = contentMatches.Count
            Dim first = contentMatches(0)
            ' For example, before "foo ", match "bar" and after " baz" give "foo «bar» baz".
            result.FirstMatchPreview = first.PreviewBefore & "«" & first.PreviewMatch & "»" & first.PreviewAfter
        Else
            result.MatchCount = 0
            result.FirstMatchPreview = ""
        End If

        Interlocked.Increment(_matched)
        RaiseEvent ResultFound(Me, result)
    End Sub

    Private Shared Function BuildContentMatcher(options As SearchOptions) As IContentMatcher
        ' An empty pattern makes ProcessFile skip reading content entirely.
        If String.IsNullOrEmpty(options.ContentPattern) Then Return New EmptyMatcher()

        Select Case options.Mode
            Case SearchMode.Regex
                Return New RegexMatcher(options.ContentPattern, options.CaseSensitive, options.WholeWord)
            Case SearchMode.Wildcard
                Dim regexPattern = WildcardToRegex(options.ContentPattern)
                Return New RegexMatcher(regexPattern, options.CaseSensitive, options.WholeWord)
            Case SearchMode.Literal, SearchMode.BooleanQuery, SearchMode.Proximity
                Return New LiteralMatcher(options.ContentPattern, options.CaseSensitive, options.WholeWord)
            Case Else
                Return New LiteralMatcher(options.ContentPattern, options.CaseSensitive, options.WholeWord)
        End Select
    End Function

    Friend Shared Function WildcardToRegex(pattern As String) As String
        Dim sb As New StringBuilder()
        ' (?s) lets * match across line breaks; for example, "a*.txt" becomes "(?s)a.*\.txt".
        sb.Append("(?s)")
        For Each c As Char In pattern
            Select Case c
                Case "*"c : sb.Append(".*")
                Case "?"c : sb.Append("."c)
                Case Else : sb.Append(Regex.Escape(c.ToString()))
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Stands in when there is no content pattern; IsEmpty being True is what makes ProcessFile
    ''' skip reading the file.
    ''' </summary>
    Private NotInheritable Class EmptyMatcher
        Implements IContentMatcher

        Public ReadOnly Property IsEmpty As Boolean Implements IContentMatcher.IsEmpty
            Get
                Return True
            End Get
        End Property

        Public Iterator Function FindAll(text As String) As IEnumerable(Of ContentMatchPosition) Implements IContentMatcher.FindAll
            ' Yield nothing
        End Function
    End Class


    Private Iterator Function EnumerateAllFiles(options As SearchOptions, ct As CancellationToken) As IEnumerable(Of FileInfo)
        For Each root In options.Paths
            ' Checked once per root; within a root, cancellation is checked again after each file
            ' is fetched.
            If ct.IsCancellationRequested Then Return
            If String.IsNullOrWhiteSpace(root) Then Continue For

            Dim normalized = root.Trim()

            ' Normalizza "c:" → "c:\" e risolvi eventuali path relativi.
            Try
                ' Turns "c:" into "c:\", so GetFullPath resolves the drive's root and not its
                ' current directory.
                If normalized.Length = 2 AndAlso normalized(1) = ":"c Then
                    normalized &= Path.DirectorySeparatorChar
                End If
                ' Relative paths resolve against the process's current directory; a path that is
                ' not valid is logged and skipped by the Catch.
                normalized = Path.GetFullPath(normalized)
            Catch
                Log.Write($"SearchEngine: percorso non valido: {root}")
                Continue For
            End Try

            If Not Directory.Exists(normalized) Then
                Log.Write($"SearchEngine: percorso non esistente: {normalized}")
                Continue For
            End If

            Log.Write($"SearchEngine: enumero {normalized}")

            ' Lazy: pull one FileInfo at a time.
            Dim fsEnum As IEnumerator(Of String) = Nothing

            Try
                fsEnum = EnumerateFolderFiles(normalized, options.Recursive).GetEnumerator()
            Catch ex As Exception
                Log.Write($"SearchEngine: EnumerateFiles fallita su {normalized}: {ex.Message}")
                Continue For
            End Try

            Using fsEnum
                Do
                    Dim hasNext As Boolean = False
                    Try
                        ' An error while advancing ends this root's listing, and the search moves
                        ' on to the next root.
                        hasNext = fsEnum.MoveNext()
                    Catch
                        hasNext = False
                    End Try
                    If Not hasNext Then Exit Do
                    If ct.IsCancellationRequested Then Exit Do

                    Dim fi As FileInfo = Nothing
                    Try
                        ' If the file vanishes or cannot be accessed between listing and this
                        ' call, it is simply not yielded.
                        fi = New FileInfo(fsEnum.Current)
                    Catch
                        ' Race: file scomparso/locked/permesso negato tra enumerazione e access.
                        fi = Nothing
                    End Try

                    If fi IsNot Nothing Then
                        Yield fi
                    End If
                Loop
            End Using
        Next
    End Function

    ''' <summary>
    ''' The files of a folder and, when recursive, of its subfolders, one folder at a time. A folder
    ''' that cannot be listed is logged and skipped; folder links and reparse points are not entered,
    ''' and devices and offline files are left out.
    ''' </summary>
    Private Iterator Function EnumerateFolderFiles(root As String, recursive As Boolean) As IEnumerable(Of String)
        ' A stack gives a depth-first walk; subfolders are pushed before the current folder's
        ' files are yielded, and the last subfolder pushed is visited first.
        Dim folders As New Stack(Of String)
        folders.Push(root)
        Do While folders.Count > 0
            Dim folder = folders.Pop()
            Try
                If recursive Then
                    ' Subfolders are listed first within the same Try, so an error while listing
                    ' them also skips this folder's own files.
                    For Each d In New DirectoryInfo(folder).EnumerateDirectories()
                        ' Not following links or junctions keeps the walk from revisiting folders
                        ' or looping forever.
                        If (d.Attributes And FileAttributes.ReparsePoint) = 0 Then folders.Push(d.FullName)
                    Next
                End If
                For Each f In New DirectoryInfo(folder).EnumerateFiles()
                    ' Files already yielded stay yielded if listing fails partway through the
                    ' folder.
                    If (f.Attributes And (FileAttributes.Device Or FileAttributes.Offline)) = 0 Then Yield f.FullName
                Next
            Catch ex As Exception
                Log.Write($"SearchEngine: EnumerateFiles fallita su {folder}: {ex.Message}")
            End Try
        Loop
    End Function
End Class
