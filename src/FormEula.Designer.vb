<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormEula
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        rtbDocumento = New RichTextBox()
        pnlBottom = New Panel()
        btnLicenze = New Button()
        btnAccetto = New Button()
        btnNonAccetto = New Button()
        pnlBottom.SuspendLayout()
        SuspendLayout()
        ' 
        ' rtbDocumento
        ' 
        rtbDocumento.BackColor = Color.White
        rtbDocumento.BorderStyle = BorderStyle.FixedSingle
        rtbDocumento.Dock = DockStyle.Fill
        rtbDocumento.Font = New Font("Segoe UI", 9F)
        rtbDocumento.Location = New Point(12, 12)
        rtbDocumento.Name = "rtbDocumento"
        rtbDocumento.ReadOnly = True
        rtbDocumento.Size = New Size(860, 528)
        rtbDocumento.TabIndex = 0
        rtbDocumento.Text = ""
        ' 
        ' pnlBottom
        ' 
        pnlBottom.Controls.Add(btnLicenze)
        pnlBottom.Controls.Add(btnAccetto)
        pnlBottom.Controls.Add(btnNonAccetto)
        pnlBottom.Dock = DockStyle.Bottom
        pnlBottom.Location = New Point(12, 540)
        pnlBottom.Name = "pnlBottom"
        pnlBottom.Size = New Size(860, 49)
        pnlBottom.TabIndex = 1
        ' 
        ' btnLicenze
        ' 
        btnLicenze.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        btnLicenze.Location = New Point(3, 10)
        btnLicenze.Name = "btnLicenze"
        btnLicenze.Size = New Size(170, 30)
        btnLicenze.TabIndex = 0
        btnLicenze.Text = "Licenze open source..."
        btnLicenze.UseVisualStyleBackColor = True
        ' 
        ' btnAccetto
        ' 
        btnAccetto.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnAccetto.DialogResult = DialogResult.OK
        btnAccetto.Location = New Point(627, 10)
        btnAccetto.Name = "btnAccetto"
        btnAccetto.Size = New Size(112, 30)
        btnAccetto.TabIndex = 1
        btnAccetto.Text = "Accetto"
        btnAccetto.UseVisualStyleBackColor = True
        ' 
        ' btnNonAccetto
        ' 
        btnNonAccetto.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnNonAccetto.DialogResult = DialogResult.Cancel
        btnNonAccetto.Location = New Point(745, 10)
        btnNonAccetto.Name = "btnNonAccetto"
        btnNonAccetto.Size = New Size(112, 30)
        btnNonAccetto.TabIndex = 2
        btnNonAccetto.Text = "Non accetto"
        btnNonAccetto.UseVisualStyleBackColor = True
        ' 
        ' FormEula
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnNonAccetto
        ClientSize = New Size(884, 601)
        Controls.Add(rtbDocumento)
        Controls.Add(pnlBottom)
        MinimumSize = New Size(700, 450)
        Name = "FormEula"
        Padding = New Padding(12)
        StartPosition = FormStartPosition.CenterParent
        Text = "Contratto di licenza"
        pnlBottom.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents rtbDocumento As RichTextBox
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents btnLicenze As Button
    Friend WithEvents btnAccetto As Button
    Friend WithEvents btnNonAccetto As Button
End Class
