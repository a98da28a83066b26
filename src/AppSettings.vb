' Keeps named settings as Key=Value lines in one file under the user's application-data folder,
' with typed helpers for the theme, text and boolean values. Every public call takes the shared
' lock and rereads the whole file into a dictionary through ReadAll, so nothing is cached. Saves
' change one key and rewrite the whole file through WriteAll. When ReadAll returns Nothing, loads
' fall back to their defaults and saves write nothing.
Imports System.IO
Imports System.Text

''' <summary>
''' Tiny key/value store in %APPDATA%\FileFinder\settings.ini.
''' Stores the last-chosen theme and other named text and boolean values.
''' File format is `Key=Value`, one per line; lines starting with `#` ignored.
''' </summary>
Public Module AppSettings

    ''' <summary>
    ''' Serializes the read-modify-write steps of the save calls, so two threads in this process
    ''' cannot lose each other's key.
    ''' </summary>
    Private ReadOnly _lock As New Object()

    Private Function SettingsPath() As String
        Dim dir = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "FileFinder")
        ' CreateDirectory does nothing when the folder already exists, so the later write never
        ' fails for a missing folder.
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, "settings.ini")
    End Function

    Private Function ReadAll() As Dictionary(Of String, String)
        ' Keys match case-insensitively, and a later duplicate line overwrites an earlier one.
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim path = SettingsPath()
        If Not File.Exists(path) Then Return dict
        Try
            For Each line In File.ReadAllLines(path)
                ' A '#' marks a comment only in the first column; " #x=1" is read as key "#x".
                If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("#") Then Continue For
                Dim eq = line.IndexOf("="c)
                ' Lines without '=' or starting with '=' (an empty key) are skipped; " Theme =
                ' Dark " becomes key Theme and value Dark after trimming.
                If eq <= 0 Then Continue For
                Dim k = line.Substring(0, eq).Trim()
                Dim v = line.Substring(eq + 1).Trim()
                dict(k) = v
            Next
        Catch
            ' Nothing tells a file that can't be read from one without keys, so no save rewrites it.
            Return Nothing
        End Try
        Return dict
    End Function

    Private Sub WriteAll(d As Dictionary(Of String, String))
        Try
            Dim sb As New StringBuilder()
            For Each kv In d
                sb.Append(kv.Key).Append("=").AppendLine(kv.Value)
            Next
            ' The file is replaced as a whole, so comment and blank lines from the old file are
            ' dropped; any write failure is silently ignored.
            File.WriteAllText(SettingsPath(), sb.ToString())
        Catch
        End Try
    End Sub

    ' ----------------------------------------------------------------------
    ' Typed convenience
    ' ----------------------------------------------------------------------

    Public Function LoadTheme() As AppTheme
        SyncLock _lock
            Dim all = ReadAll()
            Dim raw As String = Nothing
            If all IsNot Nothing AndAlso all.TryGetValue("Theme", raw) Then
                Dim t As AppTheme
                ' This TryParse overload is case-sensitive; an unknown or differently cased name
                ' falls through to the System_ default.
                If [Enum].TryParse(raw, t) Then Return t
            End If
        End SyncLock
        Return AppTheme.System_
    End Function

    Public Sub SaveTheme(t As AppTheme)
        SyncLock _lock
            Dim all = ReadAll()
            If all Is Nothing Then Return
            all("Theme") = t.ToString()
            WriteAll(all)
        End SyncLock
    End Sub

    Public Function LoadText(key As String, Optional defaultValue As String = "") As String
        If String.IsNullOrWhiteSpace(key) Then Return defaultValue
        SyncLock _lock
            Dim all = ReadAll()
            Dim raw As String = Nothing
            If all IsNot Nothing AndAlso all.TryGetValue(key, raw) Then Return raw
        End SyncLock
        Return defaultValue
    End Function

    Public Sub SaveText(key As String, value As String)
        If String.IsNullOrWhiteSpace(key) Then Return
        SyncLock _lock
            Dim all = ReadAll()
            If all Is Nothing Then Return
            ' A Nothing value is stored as an empty string, which LoadText then returns in place
            ' of its default.
            all(key) = If(value, "")
            WriteAll(all)
        End SyncLock
    End Sub

    Public Function LoadBoolean(key As String, defaultValue As Boolean) As Boolean
        ' The default goes in as "1" or "0", so a missing key comes back through the first two
        ' checks as the default itself; "true" or "False" reach Boolean.TryParse, and anything
        ' else, such as "yes", returns the default.
        Dim s = LoadText(key, If(defaultValue, "1", "0"))
        If String.Equals(s, "1", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(s, "0", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim b As Boolean
        If Boolean.TryParse(s, b) Then Return b
        Return defaultValue
    End Function

    Public Sub SaveBoolean(key As String, value As Boolean)
        SaveText(key, If(value, "1", "0"))
    End Sub

End Module
