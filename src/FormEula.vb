Public Class FormEula

    Private ReadOnly _testoLicenze As String

    Public Sub New(testoEula As String, testoLicenze As String)
        InitializeComponent()

        _testoLicenze = testoLicenze
        rtbDocumento.Text = If(testoEula, "")
        ' The caret goes to the start, so the agreement opens scrolled to the top.
        rtbDocumento.SelectionStart = 0
        rtbDocumento.SelectionLength = 0
        rtbDocumento.ScrollToCaret()
    End Sub

    Private Sub btnLicenze_Click(sender As Object, e As EventArgs) Handles btnLicenze.Click
        Using f As New FormLicenze(_testoLicenze)
            f.ShowDialog(Me)
        End Using
    End Sub

End Class
