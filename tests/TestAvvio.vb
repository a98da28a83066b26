Imports System.IO.Pipes
Imports System.Reflection

''' <summary>Start, the licence agreement and the folders to search.</summary>
Public Class TestAvvio

    ''' <summary>
    ''' Starts the program through Program.Main on a separate STA thread, then checks two things:
    ''' the arguments of a second launch reach the running window through the named pipe, and Main
    ''' logs its end once the window closes.
    ''' </summary>
    <Fact>
    Sub MainApreLaFinestraConGliArgomentiEQuelliDellaPipe()
        ProfiloPulito()
        Dim a = CartellaTemp(), b = CartellaTemp()
        ' Mono's WindowsFormsSynchronizationContext posts to the thread that first built one; that
        ' must be the tests' thread, not this short-lived one.
        Dim contesto As New WindowsFormsSynchronizationContext()
        ' Main gets one real folder and one that does not exist, and only the real one is expected
        ' in txtPaths.
        Dim avvio As New Threading.Thread(Sub() Program.Main({a, "/non/esiste"}))
        avvio.SetApartmentState(Threading.ApartmentState.STA)
        avvio.Start()
        ' Main builds the window on the other thread, so the test finds it through Program's
        ' private static _mainForm field and polls until it has a handle and is visible.
        Dim campo = GetType(MainForm).Assembly.GetType("FileFinder.Program").GetField("_mainForm", BindingFlags.Static Or BindingFlags.NonPublic)
        Assert.True(Attendi(Function()
                                Dim fm = TryCast(campo.GetValue(Nothing), MainForm)
                                Return fm IsNot Nothing AndAlso fm.IsHandleCreated AndAlso fm.Visible
                            End Function))
        Dim f = CType(campo.GetValue(Nothing), MainForm)
        ' The form belongs to the startup thread, so its text box is read through Invoke.
        Dim percorsi = Function() CStr(f.Invoke(Function() f.txtPaths.Text))
        Assert.Equal(a, percorsi())
        ' A second launch hands its arguments over the pipe, one per line.
        Using client As New NamedPipeClientStream(".", "FileFinder.ArgsPipe", PipeDirection.Out)
            client.Connect(5000)
            Using w As New StreamWriter(client)
                w.WriteLine(b)
            End Using
        End Using
        ' The folder sent over the pipe is appended after the one already listed, separated by
        ' ";".
        Assert.True(Attendi(Function() percorsi() = a & ";" & b))
        ' Closing the form on its own thread lets Main return, and Join waits up to ten seconds
        ' for that.
        f.Invoke(Sub() f.Close())
        Assert.True(avvio.Join(10000))
        Assert.Contains("Program.Main: end", File.ReadAllText(Log.FilePath))
    End Sub

    ''' <summary>
    ''' With no agreement accepted, the licence dialog opens at start. Refusing closes the window
    ''' and stores nothing, while accepting stores this version in the settings.
    ''' </summary>
    <Fact>
    Sub AccordoChiestoAlPrimoAvvioERicordatoPerVersione()
        ProfiloPulito(eula:=False)
        Dim f As MainForm = Nothing
        Dim visti = ConDialoghi(Sub() f = ApriForm(), Function(fm)
                                                          CType(fm, FormEula).btnNonAccetto.PerformClick()
                                                          Return True
                                                      End Function)
        Assert.Equal({"Contratto di licenza"}, visti)
        Assert.True(Attendi(Function() f.IsDisposed), "rifiutando il programma si chiude")
        Assert.Equal("", AppSettings.LoadText("EulaAccettataVersione"))

        visti = ConDialoghi(Sub() f = ApriForm(), Function(fm)
                                                      CType(fm, FormEula).btnAccetto.PerformClick()
                                                      Return True
                                                  End Function)
        Try
            Assert.Equal({"Contratto di licenza"}, visti)
            Assert.False(f.IsDisposed)
            Assert.Equal(VersioneApp, AppSettings.LoadText("EulaAccettataVersione"))
        Finally
            Chiudi(f)
        End Try
        ' Accepted for this version: the next start asks nothing.
        visti = ConDialoghi(Sub() f = ApriForm(), Rispondi(DialogResult.Cancel))
        Chiudi(f)
        ' Rispondi(Cancel) would have answered any modal window, so an empty list means none
        ' opened.
        Assert.Empty(visti)
    End Sub

    ''' <summary>
    ''' Folders come from arguments, a later launch, a dropped file, the folder browser and typed
    ''' text.
    ''' </summary>
    <Fact>
    Sub CartelleDaArgomentiTrascinateEDigitate()
        ProfiloPulito()
        Dim a = CartellaTemp(), b = CartellaTemp(), c = CartellaTemp(), d = CartellaTemp()
        For Each cartella In {a, b, c, d}
            File.WriteAllText(Path.Combine(cartella, "x.txt"), "parola")
        Next
        ' The second argument holds two folders joined by ";" and repeats a, yet each folder is
        ' expected once and the missing one is left out.
        Dim f = ApriForm(a, a & ";" & b, "/non/esiste")
        Try
            Assert.Equal(a & ";" & b, f.txtPaths.Text)
            ' a is already listed, so only c is appended.
            f.RiceviArgomentiEsterni({c, a})
            Assert.Equal(a & ";" & b & ";" & c, f.txtPaths.Text)
            ' A dropped file adds the folder that holds it.
            Dim dati As New DataObject(DataFormats.FileDrop, {Path.Combine(d, "x.txt")})
            ' The private DragDrop handler is invoked by reflection with a built DragEventArgs.
            Chiama(f, "txtPaths_DragDrop", f.txtPaths, New DragEventArgs(dati, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.Equal(a & ";" & b & ";" & c & ";" & d, f.txtPaths.Text)
            f.btnClearPaths.PerformClick()
            Assert.Equal("", f.txtPaths.Text)
            f.folderBrowser.SelectedPath = c
            ' The folder browser is answered with OK after SelectedPath was preset, so c fills the
            ' emptied list.
            ConDialoghi(Sub() f.btnAddPath.PerformClick(), Rispondi(DialogResult.OK))
            Assert.Equal(c, f.txtPaths.Text)
            f.txtPaths.Text = ""
            ' Typed: quotes, spaces, a trailing separator and duplicates.
            f.txtPaths.Text = """" & a & """ ; " & a & "/;" & b
            f.txtContent.Text = "parola"
            Cerca(f)
            ' Each folder holds one matching file, so exactly a and b show that a, typed quoted
            ' and again with a trailing slash, is searched once.
            Assert.Equal({a, b}.OrderBy(Function(p) p), Risultati(f).Select(Function(r) r.DirectoryPath).OrderBy(Function(p) p))
        Finally
            Chiudi(f)
        End Try
    End Sub

End Class
