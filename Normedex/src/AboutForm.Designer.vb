Partial Class AboutForm
    Inherits System.Windows.Forms.Form

#Region " Codice generato da Progettazione Windows Form "

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    Friend WithEvents lblCopyr As System.Windows.Forms.Label
    Friend WithEvents lblLaw As System.Windows.Forms.Label
    Friend WithEvents lblShareware As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AboutForm))
        Me.lblCopyr = New System.Windows.Forms.Label()
        Me.lblLaw = New System.Windows.Forms.Label()
        Me.lblShareware = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblCopyr
        '
        Me.lblCopyr.AutoSize = True
        Me.lblCopyr.BackColor = System.Drawing.Color.Transparent
        Me.lblCopyr.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyr.Location = New System.Drawing.Point(12, 184)
        Me.lblCopyr.Name = "lblCopyr"
        Me.lblCopyr.Size = New System.Drawing.Size(223, 14)
        Me.lblCopyr.TabIndex = 0
        Me.lblCopyr.Text = "Copyright © 2004, Example Author. All Right reserved."
        '
        'lblLaw
        '
        Me.lblLaw.BackColor = System.Drawing.Color.Transparent
        Me.lblLaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLaw.Location = New System.Drawing.Point(12, 132)
        Me.lblLaw.Name = "lblLaw"
        Me.lblLaw.Size = New System.Drawing.Size(300, 48)
        Me.lblLaw.TabIndex = 1
        Me.lblLaw.Text = "This computer program is protected by copyright law and international treaties. Un" & _
            "authorized duplication or distribution of this program, or any portion of it, ma" & _
            "y result in severe civil or criminal penalties, and will be prosecuted to the max" & _
            "imum extent possible under the law."
        '
        'lblShareware
        '
        Me.lblShareware.BackColor = System.Drawing.Color.Transparent
        Me.lblShareware.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblShareware.Location = New System.Drawing.Point(12, 84)
        Me.lblShareware.Name = "lblShareware"
        Me.lblShareware.Size = New System.Drawing.Size(296, 48)
        Me.lblShareware.TabIndex = 2
        Me.lblShareware.Text = "This is is a non-registered version of the Normedex FingerPrint .NET Control, which" & _
            " should not be used in production environment. Please buy the registered copy fr" & _
            "om the vendor.example Web site. This message is displayed as a reminder that th" & _
            "is is not the full version."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(252, 180)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(56, 20)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Close"
        '
        'AboutForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(320, 202)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblShareware)
        Me.Controls.Add(Me.lblLaw)
        Me.Controls.Add(Me.lblCopyr)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About Normedex FingerPrint .NET Control"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
