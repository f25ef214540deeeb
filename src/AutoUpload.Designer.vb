<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoUpload
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoUpload))
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.StrumentiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InserisciCredenzialiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ChiudiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InstallaToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.AvvisiToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DistribuzioneToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.CreaSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.AvvisiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TuttiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UnClienteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DistribuzioneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.CreaElencoFileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Location = New System.Drawing.Point(3, 39)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(730, 233)
        Me.TextBox1.TabIndex = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StrumentiToolStripMenuItem, Me.InstallaToolStripMenuItem1, Me.CreaSetup})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(735, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'StrumentiToolStripMenuItem
        '
        Me.StrumentiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InserisciCredenzialiToolStripMenuItem, Me.ToolStripSeparator2, Me.ChiudiToolStripMenuItem})
        Me.StrumentiToolStripMenuItem.Name = "StrumentiToolStripMenuItem"
        Me.StrumentiToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.StrumentiToolStripMenuItem.Text = "&File"
        '
        'InserisciCredenzialiToolStripMenuItem
        '
        Me.InserisciCredenzialiToolStripMenuItem.Name = "InserisciCredenzialiToolStripMenuItem"
        Me.InserisciCredenzialiToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.InserisciCredenzialiToolStripMenuItem.Text = "&Inserisci Credenziali"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(174, 6)
        '
        'ChiudiToolStripMenuItem
        '
        Me.ChiudiToolStripMenuItem.Name = "ChiudiToolStripMenuItem"
        Me.ChiudiToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.ChiudiToolStripMenuItem.Text = "&Chiudi"
        '
        'InstallaToolStripMenuItem1
        '
        Me.InstallaToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AvvisiToolStripMenuItem1, Me.DistribuzioneToolStripMenuItem1})
        Me.InstallaToolStripMenuItem1.Name = "InstallaToolStripMenuItem1"
        Me.InstallaToolStripMenuItem1.Size = New System.Drawing.Size(56, 20)
        Me.InstallaToolStripMenuItem1.Text = "&Installa"
        '
        'AvvisiToolStripMenuItem1
        '
        Me.AvvisiToolStripMenuItem1.Name = "AvvisiToolStripMenuItem1"
        Me.AvvisiToolStripMenuItem1.Size = New System.Drawing.Size(143, 22)
        Me.AvvisiToolStripMenuItem1.Text = "&Avvisi"
        '
        'DistribuzioneToolStripMenuItem1
        '
        Me.DistribuzioneToolStripMenuItem1.Name = "DistribuzioneToolStripMenuItem1"
        Me.DistribuzioneToolStripMenuItem1.Size = New System.Drawing.Size(143, 22)
        Me.DistribuzioneToolStripMenuItem1.Text = "&Distribuzione"
        '
        'CreaSetup
        '
        Me.CreaSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AvvisiToolStripMenuItem, Me.DistribuzioneToolStripMenuItem, Me.ToolStripSeparator1, Me.CreaElencoFileToolStripMenuItem1})
        Me.CreaSetup.Name = "CreaSetup"
        Me.CreaSetup.Size = New System.Drawing.Size(182, 20)
        Me.CreaSetup.Text = "&Crea Pacchetti Aggiornamento"
        '
        'AvvisiToolStripMenuItem
        '
        Me.AvvisiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TuttiToolStripMenuItem, Me.UnClienteToolStripMenuItem})
        Me.AvvisiToolStripMenuItem.Name = "AvvisiToolStripMenuItem"
        Me.AvvisiToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.AvvisiToolStripMenuItem.Text = "&Avvisi"
        '
        'TuttiToolStripMenuItem
        '
        Me.TuttiToolStripMenuItem.Name = "TuttiToolStripMenuItem"
        Me.TuttiToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.TuttiToolStripMenuItem.Text = "&Tutti"
        '
        'UnClienteToolStripMenuItem
        '
        Me.UnClienteToolStripMenuItem.Name = "UnClienteToolStripMenuItem"
        Me.UnClienteToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.UnClienteToolStripMenuItem.Text = "&Un Cliente"
        '
        'DistribuzioneToolStripMenuItem
        '
        Me.DistribuzioneToolStripMenuItem.Name = "DistribuzioneToolStripMenuItem"
        Me.DistribuzioneToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.DistribuzioneToolStripMenuItem.Text = "&Distribuzione"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(188, 6)
        '
        'CreaElencoFileToolStripMenuItem1
        '
        Me.CreaElencoFileToolStripMenuItem1.Name = "CreaElencoFileToolStripMenuItem1"
        Me.CreaElencoFileToolStripMenuItem1.Size = New System.Drawing.Size(191, 22)
        Me.CreaElencoFileToolStripMenuItem1.Text = "&Crea Elenco File Avvisi"
        '
        'AutoUpload
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(735, 284)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "AutoUpload"
        Me.Text = "Auto Upload"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents StrumentiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InserisciCredenzialiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChiudiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CreaSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AvvisiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TuttiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DistribuzioneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnClienteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InstallaToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AvvisiToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DistribuzioneToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CreaElencoFileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator

End Class
