<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormLicenze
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormLicenze))
        rtbDocumento = New RichTextBox()
        pnlBottom = New Panel()
        btnChiudi = New Button()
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
        pnlBottom.Controls.Add(btnChiudi)
        pnlBottom.Dock = DockStyle.Bottom
        pnlBottom.Location = New Point(12, 540)
        pnlBottom.Name = "pnlBottom"
        pnlBottom.Size = New Size(860, 49)
        pnlBottom.TabIndex = 1
        ' 
        ' btnChiudi
        ' 
        btnChiudi.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnChiudi.Location = New Point(745, 10)
        btnChiudi.Name = "btnChiudi"
        btnChiudi.Size = New Size(112, 30)
        btnChiudi.TabIndex = 0
        btnChiudi.Text = "Chiudi"
        btnChiudi.UseVisualStyleBackColor = True
        ' 
        ' FormLicenze
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(884, 601)
        Controls.Add(rtbDocumento)
        Controls.Add(pnlBottom)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MinimumSize = New Size(700, 450)
        Name = "FormLicenze"
        Padding = New Padding(12)
        StartPosition = FormStartPosition.CenterParent
        Text = "Licenze Open Source"
        pnlBottom.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents rtbDocumento As RichTextBox
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents btnChiudi As Button
End Class
