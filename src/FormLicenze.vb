''' <summary>
''' Shows the given document text in a rich text box, with the caret and view at the very start,
''' until the close button closes the form.
''' </summary>
Public Class FormLicenze

    Public Sub New(testoDocumento As String)
        InitializeComponent()

        rtbDocumento.Text = If(testoDocumento, "")
        rtbDocumento.SelectionStart = 0
        rtbDocumento.SelectionLength = 0
        rtbDocumento.ScrollToCaret()
    End Sub

    Private Sub btnChiudi_Click(sender As Object, e As EventArgs) Handles btnChiudi.Click
        Close()
    End Sub

End Class
