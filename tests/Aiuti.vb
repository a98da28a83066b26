Imports System.Reflection

''' <summary>Shared steps of the tests: a clean profile, the main window, modal dialogs.</summary>
Public Module Aiuti

    Public Const VersioneApp As String = "20260423.1340"

    Public ReadOnly Property CartellaConfig As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FileFinder")
        End Get
    End Property

    ''' <summary>Empties the program's settings and history; with eula the agreement of this version is already accepted.</summary>
    Public Sub ProfiloPulito(Optional eula As Boolean = True, Optional altreRighe As String = "")
        If Directory.Exists(CartellaConfig) Then Directory.Delete(CartellaConfig, True)
        Directory.CreateDirectory(CartellaConfig)
        ' The update check goes to a closed port of this machine unless a test points it elsewhere.
        Dim righe = If(eula, "EulaAccettataVersione=" & VersioneApp & vbLf, "") &
                    "UrlVersioneRemota=http://127.0.0.1:1/versione.php" & vbLf & altreRighe
        File.WriteAllText(Path.Combine(CartellaConfig, "settings.ini"), righe)
    End Sub

    Public Function CartellaTemp() As String
        Dim d = Path.Combine(Path.GetTempPath(), "fft_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>A new folder holding the given files, as name, text, name, text...</summary>
    Public Function CartellaConFile(ParamArray nomiETesti As String()) As String
        Dim d = CartellaTemp()
        For i = 0 To nomiETesti.Length - 2 Step 2
            File.WriteAllText(Path.Combine(d, nomiETesti(i)), nomiETesti(i + 1))
        Next
        Return d
    End Function

    Public Function ApriForm(ParamArray args As String()) As MainForm
        ' Awaits in the form resume on this thread, as under Application.Run.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim f As New MainForm(args)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Public Sub Chiudi(f As Form)
        If f IsNot Nothing AndAlso Not f.IsDisposed Then f.Close() : f.Dispose()
        Application.DoEvents()
    End Sub

    Public Function Attendi(condizione As Func(Of Boolean), Optional secondi As Integer = 15) As Boolean
        Dim fine = DateTime.Now.AddSeconds(secondi)
        Do Until condizione()
            If DateTime.Now > fine Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Cerca(f As MainForm)
        f.btnSearch.PerformClick()
        Assert.True(Attendi(Function() f.btnSearch.Enabled), "la ricerca non finisce")
    End Sub

    Public Function Campo(f As Object, nome As String) As Object
        Return f.GetType().GetField(nome, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
    End Function

    Public Function Chiama(f As Object, nome As String, ParamArray args As Object()) As Object
        Try
            Return f.GetType().GetMethod(nome, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(f, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Risultati(f As MainForm) As List(Of SearchResult)
        Return CType(Campo(f, "_results"), List(Of SearchResult))
    End Function

    ''' <summary>
    ''' Answers the modal windows that open while azione runs: risposta gets each one and returns
    ''' True once it has closed it. Returns the text of the message boxes seen.
    ''' </summary>
    Public Function ConDialoghi(azione As Action(Of List(Of String)), risposta As Func(Of Form, Boolean)) As List(Of String)
        Dim visti As New List(Of String)
        Dim gestiti As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each fm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If Not fm.Modal OrElse gestiti.Contains(fm) Then Continue For
                                   visti.Add(TestoDialogo(fm))
                                   If risposta(fm) Then gestiti.Add(fm)
                               Next
                           End Sub
        t.Start()
        Try
            azione(visti)
        Finally
            t.Stop() : t.Dispose()
        End Try
        Return visti
    End Function

    ''' <summary>The message of a MessageBox (Mono keeps it in a private field), else the form's title.</summary>
    Public Function TestoDialogo(fm As Form) As String
        Dim campoTesto = fm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return If(campoTesto Is Nothing, fm.Text, CStr(campoTesto.GetValue(fm)))
    End Function

    Public Function Rispondi(esito As DialogResult) As Func(Of Form, Boolean)
        Return Function(fm)
                   fm.DialogResult = esito
                   Return True
               End Function
    End Function

    ''' <summary>Answers Mono's save dialog with the given file.</summary>
    Public Function SalvaCome(percorso As String) As Func(Of Form, Boolean)
        Return Function(fm)
                   Dim nome = fm.Controls.OfType(Of ComboBox).First(Function(c) Not c.Text.Contains("(*."))
                   nome.Text = percorso
                   fm.Controls.OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
                   Return True
               End Function
    End Function

    ''' <summary>An HTTP server on 127.0.0.1 that answers every request with corpo.</summary>
    Public Function ServerHttp(corpo As String) As Net.Sockets.TcpListener
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Task.Run(Sub()
                     Try
                         Do
                             Using c = l.AcceptTcpClient(), s = c.GetStream()
                                 Dim buf(8191) As Byte
                                 s.Read(buf, 0, buf.Length)
                                 Dim b = Text.Encoding.UTF8.GetBytes(corpo)
                                 Dim h = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & b.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                 s.Write(h, 0, h.Length) : s.Write(b, 0, b.Length)
                             End Using
                         Loop
                     Catch
                     End Try
                 End Sub)
        Return l
    End Function

    ''' <summary>
    ''' Puts first on PATH a program of that name that records its arguments, and the text of
    ''' any file they name, in the returned log file; stubs/bin ends PATH after a ";".
    ''' </summary>
    Public Function ProgrammaFinto(nome As String) As String
        Dim d = CartellaTemp()
        Dim registro = Path.Combine(d, nome & ".log")
        File.WriteAllText(Path.Combine(d, nome), "#!/bin/sh" & vbLf & "echo ""$*"" >> '" & registro & "'" & vbLf &
                          "for a in ""$@""; do [ -f ""$a"" ] && cat ""$a"" >> '" & registro & "'; done" & vbLf & "exit 0" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(d, nome)).WaitForExit()
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "bin"))
        Dim originale = Environment.GetEnvironmentVariable("PATH").Split(";"c)(0)
        Environment.SetEnvironmentVariable("PATH", d & ":" & originale & ":;" & stubs)
        Return registro
    End Function

    Public Function Registrato(registro As String, atteso As String) As String
        Attendi(Function() File.Exists(registro) AndAlso File.ReadAllText(registro).Contains(atteso), 10)
        Return If(File.Exists(registro), File.ReadAllText(registro), "")
    End Function

End Module
