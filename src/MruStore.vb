' Keeps two most-recently-used string lists, names and contents, each capped at MaxItems, and
' persists them to one text file under the application-data folder. Load builds a store from the
' [Names] and [Contents] sections, PushName and PushContent move a value to the front, and Save
' writes both sections back. The path is resolved once, and file errors are swallowed, so a failed
' load gives empty lists.
Imports System.IO
Imports System.Text

''' <summary>Most-recently-used lists persisted to %APPDATA%\FileFinder\mru.txt.</summary>
Public NotInheritable Class MruStore
    Public Const MaxItems As Integer = 10

    ''' <summary>
    ''' Evaluated once, when the class is first used; an empty path here makes both Load and Save do
    ''' nothing.
    ''' </summary>
    Private Shared ReadOnly _filePath As String = GetDefaultFilePath()

    Public Property Names As New List(Of String)
    Public Property Contents As New List(Of String)

    Private Shared Function GetDefaultFilePath() As String
        Try
            Dim dir = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "FileFinder")
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Return Path.Combine(dir, "mru.txt")
        Catch
            Return ""
        End Try
    End Function

    Public Shared Function Load() As MruStore
        Dim store As New MruStore()
        Try
            If String.IsNullOrEmpty(_filePath) OrElse Not File.Exists(_filePath) Then
                Return store
            End If
            Dim lines As String() = File.ReadAllLines(_filePath)
            Dim section As String = ""
            For Each line In lines
                If line Is Nothing Then Continue For
                ' Only the two headers that Save writes switch the current section, so an entry
                ' wrapped in brackets stays an entry. Lines before any header are ignored.
                If line = "[Names]" OrElse line = "[Contents]" Then
                    ' Strips the brackets, so "[Names]" gives "Names", which matches the Select
                    ' Case labels below.
                    section = line.Substring(1, line.Length - 2)
                    Continue For
                End If
                If String.IsNullOrEmpty(line) Then Continue For
                Select Case section
                    Case "Names"
                        ' Entries beyond MaxItems in a section are dropped, so a file holding more
                        ' loads only its first ten.
                        If store.Names.Count < MaxItems Then store.Names.Add(line)
                    Case "Contents"
                        If store.Contents.Count < MaxItems Then store.Contents.Add(line)
                End Select
            Next
        Catch
        End Try
        Return store
    End Function

    Public Sub Save()
        Try
            If String.IsNullOrEmpty(_filePath) Then Return
            Dim sb As New StringBuilder()
            sb.AppendLine("[Names]")
            ' Save does not cap the lists, since callers can fill Names and Contents directly; the
            ' cap is applied again on the next Load.
            For Each n In Names : sb.AppendLine(n) : Next
            sb.AppendLine("[Contents]")
            For Each c In Contents : sb.AppendLine(c) : Next
            File.WriteAllText(_filePath, sb.ToString())
        Catch
        End Try
    End Sub

    Public Sub PushName(value As String)
        PushInto(Names, value)
    End Sub

    Public Sub PushContent(value As String)
        PushInto(Contents, value)
    End Sub

    Private Shared Sub PushInto(list As List(Of String), value As String)
        If String.IsNullOrEmpty(value) Then Return
        ' Walks backward so that RemoveAt does not shift entries not yet checked; every ordinal
        ' (case-sensitive) duplicate is removed. With [a, b, c], pushing b gives [b, a, c].
        For i As Integer = list.Count - 1 To 0 Step -1
            If String.Equals(list(i), value, StringComparison.Ordinal) Then
                list.RemoveAt(i)
            End If
        Next
        list.Insert(0, value)
        ' Trims from the tail, so the oldest entries fall off once the list passes MaxItems.
        While list.Count > MaxItems
            list.RemoveAt(list.Count - 1)
        End While
    End Sub

End Class
