Public Class TestRicerca

    <Fact>
    Sub RicercaPerContenutoElencaIFileTrovati()
        ProfiloPulito()
        Dim cartella = CartellaTemp()
        File.WriteAllText(Path.Combine(cartella, "uno.txt"), "alfa beta alfa")
        File.WriteAllText(Path.Combine(cartella, "due.log"), "gamma" & vbLf & "alfa")
        File.WriteAllText(Path.Combine(cartella, "tre.txt"), "nulla")
        Dim f = ApriForm()
        Try
            f.txtPaths.Text = cartella
            f.txtContent.Text = "alfa"
            Cerca(f)
            Assert.Equal(2, f.lvResults.VirtualListSize)
            Assert.Equal({"due.log", "uno.txt"}, Risultati(f).Select(Function(r) r.FileName).OrderBy(Function(n) n))
            Assert.Equal("Completato — 2 file trovati su 3 scansionati", f.lblStatusMain.Text)
        Finally
            Chiudi(f)
        End Try
    End Sub

End Class
