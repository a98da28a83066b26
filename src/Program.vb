' Starts the application as a single instance per session, using a named mutex to decide whether
' this process is the first. A later process does not open a window; it sends its command-line
' arguments, or a show token when there are none, over a named pipe and exits. The first process
' creates the main form, runs a background loop that accepts one pipe client at a time and reads
' its lines, then posts them to the form on the UI thread. Global handlers log exceptions from the
' UI thread, the AppDomain and unobserved tasks. On shutdown the listener is cancelled and the
' mutex released.
Imports System.Runtime.InteropServices
Imports System.IO.Pipes
Imports System.Runtime.Versioning
Imports System.Drawing.Text

Module Program

    ''' <summary>
    ''' The Local prefix scopes the mutex to the current logon session, so instances in other
    ''' sessions do not see each other.
    ''' </summary>
    Private Const NomeMutexApp As String = "Local\FileFinder.SingleInstance"
    Private Const NomePipeArgomenti As String = "FileFinder.ArgsPipe"
    ''' <summary>
    ''' Sent in place of an empty argument list; InoltraArgomentiAlForm turns it back into an empty
    ''' array for the form.
    ''' </summary>
    Private Const TokenMostraFinestra As String = "__SHOW__"

    Private _mutexIstanza As Threading.Mutex
    Private _cancellazionePipe As Threading.CancellationTokenSource
    Private _mainForm As MainForm

    <STAThread>
    Sub Main(args As String())
        ' 1. Inizializza il logger PRIMA di tutto
        Log.Init()
        Log.Write("Program.Main: start")
        If args IsNot Nothing AndAlso args.Length > 0 Then
            Log.Write($"Program.Main: args=[{String.Join("|", args)}]")
        End If

        ' 2. Single instance check
        Dim eNuovaIstanza As Boolean = False
        Try
            ' Passing True requests initial ownership; eNuovaIstanza comes back False when another
            ' process already created the name. If creation throws, the process behaves as the
            ' first instance.
            _mutexIstanza = New Threading.Mutex(True, NomeMutexApp, eNuovaIstanza)
        Catch ex As Exception
            Log.WriteException("Mutex create", ex)
            eNuovaIstanza = True  ' procedi comunque
        End Try
        ' A secondary instance forwards and returns before any handler, form or pipe server
        ' exists.
        If Not eNuovaIstanza Then
            InviaArgomentiAIstanzaAttiva(args)
            Exit Sub
        End If

        ' 3. Registra handler di eccezioni GLOBALI (UI, AppDomain, Tasks)
        AddHandler Application.ThreadException, AddressOf OnUiException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTask

        ' 4. Inizializza la UI
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' 5. Avvia l'applicazione con loop protetto
        Try
            _mainForm = New MainForm(args)

            ' Prepara pipe server per future invocazioni
            Dim hForm As IntPtr = _mainForm.Handle
            _cancellazionePipe = New Threading.CancellationTokenSource()
            Dim listener As Task = Task.Run(Function() AscoltaPipeLoopAsync(_cancellazionePipe.Token))

            Application.Run(_mainForm)

            ' Cleanup pipe listener
            Try
                _cancellazionePipe.Cancel()
                ' Waits at most one second for the listener to observe cancellation; any exception
                ' from the wait is swallowed.
                listener.Wait(1000)
            Catch
            End Try
        Catch ex As Exception
            Log.WriteException("Application.Run", ex)
            MessageBox.Show("Errore fatale: " & ex.Message & vbCrLf & vbCrLf & "Log: " & Log.FilePath,
                "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try
                If _mutexIstanza IsNot Nothing Then
                    ' ReleaseMutex must run on the thread that acquired the mutex, which is this
                    ' Main thread. It throws if ownership was never obtained, and the empty Catch
                    ' absorbs that.
                    _mutexIstanza.ReleaseMutex()
                    _mutexIstanza.Dispose()
                End If
            Catch
            End Try
        End Try
        Log.Write("Program.Main: end")
    End Sub

    Private Sub InoltraArgomentiAlForm(argomenti As List(Of String))
        If _mainForm Is Nothing OrElse _mainForm.IsDisposed Then Exit Sub
        Try
            If Not _mainForm.IsHandleCreated Then Exit Sub
            ' Called from the thread-pool listener, so the work is posted to the UI thread. The
            ' cast to MethodInvoker gives the multi-line lambda a concrete delegate type.
            _mainForm.BeginInvoke(CType(Sub()
                If argomenti Is Nothing OrElse argomenti.Count = 0 Then
                    _mainForm.RiceviArgomentiEsterni(Array.Empty(Of String)())
                    Exit Sub
                End If
                If argomenti.Count = 1 AndAlso
                   String.Equals(argomenti(0), TokenMostraFinestra, StringComparison.Ordinal) Then
                    _mainForm.RiceviArgomentiEsterni(Array.Empty(Of String)())
                    Exit Sub
                End If
                _mainForm.RiceviArgomentiEsterni(argomenti)
            End Sub, MethodInvoker))
        Catch ex As Exception
            Log.WriteException("InoltraArgomentiAlForm", ex)
        End Try
    End Sub

    Private Sub InviaArgomentiAIstanzaAttiva(args As String())
        Dim payload As String() = If(args IsNot Nothing AndAlso args.Length > 0,
            args, {TokenMostraFinestra})
        ' Each attempt waits up to 180 ms to connect, then sleeps 120 ms, so 25 timeouts take
        ' about 25 × 300 ms = 7.5 s. Timeouts are never logged, other errors only on the last
        ' attempt, and after 25 failures the arguments are dropped.
        For tentativo As Integer = 1 To 25
            Try
                Using client As New NamedPipeClientStream(".", NomePipeArgomenti, PipeDirection.Out)
                    client.Connect(180)
                    ' leaveOpen keeps the pipe alive when the writer is disposed, and the outer
                    ' Using then closes it. AutoFlush pushes each line immediately.
                    Using writer As New IO.StreamWriter(client, Text.Encoding.UTF8,
                        4096, leaveOpen:=True)
                        writer.AutoFlush = True
                        For Each riga As String In payload
                            writer.WriteLine(riga)
                        Next
                    End Using
                    Exit For
                End Using
            Catch ex As TimeoutException
                Threading.Thread.Sleep(120)
            Catch ex As Exception
                If tentativo = 25 Then Log.WriteException("InviaArgomentiAIstanzaAttiva", ex)
                Threading.Thread.Sleep(120)
            End Try
        Next
    End Sub

    Private Sub OnUiException(sender As Object, e As Threading.ThreadExceptionEventArgs)
        Log.WriteException("UI thread", e.Exception)
        MessageBox.Show("Errore UI: " & e.Exception.Message & vbCrLf & vbCrLf & "Dettagli in: " & Log.FilePath,
            "FileFinder", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub OnDomainException(sender As Object, e As UnhandledExceptionEventArgs)
        Dim ex = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            Log.WriteException("AppDomain", ex)
        Else
            Log.Write("AppDomain exception (non-Exception object)")
        End If
    End Sub

    Private Sub OnUnobservedTask(sender As Object, e As UnobservedTaskExceptionEventArgs)
        Log.WriteException("Unobserved Task", e.Exception)
        ' Marking the exception observed stops the runtime from escalating it after it has been
        ' logged.
        e.SetObserved()
    End Sub

    Private Async Function AscoltaPipeLoopAsync(ct As Threading.CancellationToken) As Task
        Do While Not ct.IsCancellationRequested
            Try
                ' A new single-instance server is created for each client and disposed after it. A
                ' client that connects between two servers times out and is covered by the
                ' sender's retries.
                Using serverPipe As New NamedPipeServerStream(
                    NomePipeArgomenti, PipeDirection.In, 1,
                    PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                    Await serverPipe.WaitForConnectionAsync(ct)

                    Dim argomenti As New List(Of String)
                    ' The reader detects a byte order mark if present and leaves the pipe open for
                    ' the enclosing Using. Reading ends when the client closes its side and
                    ' ReadLineAsync returns Nothing.
                    Using reader As New IO.StreamReader(serverPipe, Text.Encoding.UTF8, True, 4096, True)
                        Dim linea As String
                        Do
                            linea = Await reader.ReadLineAsync()
                            If linea Is Nothing Then Exit Do
                            If Not String.IsNullOrWhiteSpace(linea) Then argomenti.Add(linea)
                        Loop
                    End Using

                    ' Runs on a thread-pool thread; the forwarding method marshals the call onto
                    ' the form's thread.
                    InoltraArgomentiAlForm(argomenti)
                End Using
            Catch ex As OperationCanceledException
                Exit Do
            Catch ex As Exception
                Log.WriteException("AscoltaPipeLoopAsync", ex)
            End Try
        Loop
    End Function

End Module
