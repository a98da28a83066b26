Imports System.IO
Imports System.Text

Public Module FileContentReader
    ''' <summary>
    ''' Returns False, with text left Nothing, when the file is missing, larger than maxBytes,
    ''' judged binary, or fails with an I/O or access error. A maxBytes of zero or less means no
    ''' size limit. An empty file gives "" and True.
    ''' </summary>
    Public Function TryReadAllText(path As String, maxBytes As Long, skipBinary As Boolean, ByRef text As String) As Boolean
        text = Nothing
        Dim fi As New FileInfo(path)
        If Not fi.Exists Then Return False
        If fi.Length = 0 Then
            text = ""
            Return True
        End If
        If maxBytes > 0 AndAlso fi.Length > maxBytes Then Return False
        Try
            ' The share flags let the file be read while another process still has it open for
            ' writing or deletion.
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete, 65536, FileOptions.SequentialScan)
                ' Inspect up to the first 4 KB to detect a BOM or binary content.
                Dim toRead = CInt(Math.Min(4096L, fs.Length))
                Dim head(toRead - 1) As Byte
                Dim read As Integer = 0
                Dim enc As Encoding
                ' Read may return fewer bytes than asked, so this loops until the sample is full
                ' or the stream ends.
                While read < toRead
                    Dim n = fs.Read(head, read, toRead - read)
                    If n <= 0 Then Exit While
                    read += n
                End While
                ' The NULs of UTF-16 and UTF-32 text are not binary when a byte-order mark says so.
                Dim bomWide = read >= 2 AndAlso ((head(0) = &HFF AndAlso head(1) = &HFE) OrElse (head(0) = &HFE AndAlso head(1) = &HFF) OrElse
                    (read >= 4 AndAlso head(0) = 0 AndAlso head(1) = 0 AndAlso head(2) = &HFE AndAlso head(3) = &HFF))
                If skipBinary AndAlso Not bomWide AndAlso LooksBinary(head, read) Then Return False
                enc = DetectEncoding(head, read)
                ' Rewind so the reader decodes the whole file. The reader also checks for a BOM,
                ' which then takes precedence over enc.
                fs.Position = 0
                Using sr As New StreamReader(fs, enc, True, 65536, False)
                    text = sr.ReadToEnd()
                End Using
            End Using
            ' Normalize line endings to LF.
            If Not String.IsNullOrEmpty(text) AndAlso text.IndexOf(ControlChars.Cr) >= 0 Then
                ' CRLF must be replaced first so it becomes a single LF. Lone CRs are replaced
                ' after that, so "a\r\nb\rc" becomes "a\nb\nc".
                text = text.Replace(vbCrLf, vbLf).Replace(ControlChars.Cr, ControlChars.Lf)
            End If
            Return True
        Catch ioEx As IOException
            Return False
        Catch uaEx As UnauthorizedAccessException
            Return False
        End Try
    End Function

    Private Function LooksBinary(buffer As Byte(), count As Integer) As Boolean
        ' Treat the sample as binary if it holds any NUL, or if more than
        ' 1/32 of its bytes are control characters that text rarely contains.
        Dim controls As Integer = 0
        For i = 0 To count - 1
            Dim b = buffer(i)
            If b = 0 Then
                ' A single NUL anywhere in the sample is enough.
                Return True
            ElseIf b < 9 OrElse (b > 13 AndAlso b < 32) Then
                controls += 1
            End If
        Next
        ' Bytes 9 to 13 (tab through CR) are not counted. For a 4096-byte sample the limit is 128,
        ' so 129 such bytes mark it binary.
        Return controls > count \ 32
    End Function

    Private Function DetectEncoding(head As Byte(), count As Integer) As Encoding
        ' BOMs
        If count >= 3 AndAlso head(0) = &HEF AndAlso head(1) = &HBB AndAlso head(2) = &HBF Then Return Encoding.UTF8
        If count >= 4 AndAlso head(0) = &HFF AndAlso head(1) = &HFE AndAlso head(2) = &H0 AndAlso head(3) = &H0 Then Return Encoding.UTF32
        If count >= 2 AndAlso head(0) = &HFF AndAlso head(1) = &HFE Then Return Encoding.Unicode
        If count >= 2 AndAlso head(0) = &HFE AndAlso head(1) = &HFF Then Return Encoding.BigEndianUnicode
        ' Too few bytes to judge; assume UTF-8.
        If count < 16 Then Return Encoding.UTF8
        ' With skipBinary on, a sample without BOM containing any NUL is rejected before this runs.
        ' This check therefore only decides when skipBinary is off.
        Dim nulls As Integer = 0, half As Integer = count \ 2
        Dim i As Integer = 1
        While i < count
            ' Counts odd positions that hold NUL after a non-NUL byte. For 4096 bytes, half is
            ' 2048, so more than 1024 such pairs are needed.
            If head(i) = 0 AndAlso head(i - 1) <> 0 Then nulls += 1
            i += 2
        End While
        ' Heuristic: UTF-16LE ASCII has a NUL alternating with every other byte.
        If nulls > half \ 2 Then Return Encoding.Unicode
        Return Encoding.UTF8
    End Function
End Module
