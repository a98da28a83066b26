' Appends timestamped lines to one session log in the temp folder. Init must run first: Write does
' nothing while the path is unset, and a failed Init leaves logging off.
Imports System.Globalization
Imports System.IO
Imports System.Threading

' Modulo minimale di logging su file per FileFinder.
' Scrive in %TEMP%\FileFinder\FileFinder.log (sia DEBUG che RELEASE),
' perche' nelle GUI apps Windows senza console il Debug.WriteLine si perde.

Public Module Log

    Private ReadOnly _lock As New Object()
    Private _path As String = Nothing

    Public ReadOnly Property FilePath As String
        Get
            Return _path
        End Get
    End Property

    Public Sub Init()
        Try
            Dim dir As String = Path.Combine(Path.GetTempPath(), "FileFinder")
            Directory.CreateDirectory(dir)
            _path = Path.Combine(dir, "FileFinder.log")
            ' Overwrites the log of any earlier session.
            File.WriteAllText(_path, $"=== Session start {DateTime.Now:u} ===" & Environment.NewLine)
        Catch
            _path = Nothing
        End Try
    End Sub

    Public Sub Write(message As String)
        If String.IsNullOrEmpty(_path) Then Return
        Try
            SyncLock _lock
                ' Yields for example "14:03:07.125 [T1  ] message", the thread id left-aligned in
                ' three characters.
                Dim line As String = String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} [T{1,-3}] {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message)
                ' Write failures are swallowed.
                File.AppendAllText(_path, line & Environment.NewLine)
                Debug.WriteLine(line)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Sub WriteException(context As String, ex As Exception)
        Write($"EXCEPTION in {context}: {ex.GetType().Name}: {ex.Message}")
        Write(ex.StackTrace)
        If ex.InnerException IsNot Nothing Then
            ' Inner exceptions recurse, each adding " (inner)" to the context.
            WriteException(context & " (inner)", ex.InnerException)
        End If
    End Sub

End Module
