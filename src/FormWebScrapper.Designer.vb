<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormWebScrapper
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
        Me.tbxCopyFromPage = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.btnSkybetFootball = New System.Windows.Forms.Button()
        Me.btnSkybetFootballTTS2G = New System.Windows.Forms.Button()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tbxCopyFromPage
        '
        Me.tbxCopyFromPage.Location = New System.Drawing.Point(12, 12)
        Me.tbxCopyFromPage.Multiline = True
        Me.tbxCopyFromPage.Name = "tbxCopyFromPage"
        Me.tbxCopyFromPage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbxCopyFromPage.Size = New System.Drawing.Size(300, 380)
        Me.tbxCopyFromPage.TabIndex = 0
        '
        'btnSkybetFootball
        '
        Me.btnSkybetFootball.Location = New System.Drawing.Point(12, 400)
        Me.btnSkybetFootball.Name = "btnSkybetFootball"
        Me.btnSkybetFootball.Size = New System.Drawing.Size(145, 40)
        Me.btnSkybetFootball.TabIndex = 1
        Me.btnSkybetFootball.Text = "Skybet Football (Yes/No)"
        Me.btnSkybetFootball.UseVisualStyleBackColor = True
        '
        'btnSkybetFootballTTS2G
        '
        Me.btnSkybetFootballTTS2G.Location = New System.Drawing.Point(167, 400)
        Me.btnSkybetFootballTTS2G.Name = "btnSkybetFootballTTS2G"
        Me.btnSkybetFootballTTS2G.Size = New System.Drawing.Size(145, 40)
        Me.btnSkybetFootballTTS2G.TabIndex = 2
        Me.btnSkybetFootballTTS2G.Text = "Skybet Team To Score 2+ Goals"
        Me.btnSkybetFootballTTS2G.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(324, 12)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(560, 428)
        Me.DataGridView1.TabIndex = 3
        '
        'FormWebScrapper
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(896, 452)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.btnSkybetFootballTTS2G)
        Me.Controls.Add(Me.btnSkybetFootball)
        Me.Controls.Add(Me.tbxCopyFromPage)
        Me.Name = "FormWebScrapper"
        Me.Text = "Odds Compiler"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents tbxCopyFromPage As System.Windows.Forms.TextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents btnSkybetFootball As System.Windows.Forms.Button
    Friend WithEvents btnSkybetFootballTTS2G As System.Windows.Forms.Button
End Class
