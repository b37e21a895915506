<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formexe
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.NomFichier = New System.Windows.Forms.TextBox()
        Me.Demarrer = New System.Windows.Forms.Button()
        Me.ws3650 = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LastDBRecTZ = New System.Windows.Forms.TextBox()
        Me.LastDBTstamp = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LastFichRecTZ = New System.Windows.Forms.TextBox()
        Me.LastFichTstamp = New System.Windows.Forms.TextBox()
        Me.Donnees = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Fichier historique :"
        '
        'NomFichier
        '
        Me.NomFichier.Location = New System.Drawing.Point(130, 12)
        Me.NomFichier.Name = "NomFichier"
        Me.NomFichier.Size = New System.Drawing.Size(250, 20)
        '
        'Demarrer
        '
        Me.Demarrer.Location = New System.Drawing.Point(390, 10)
        Me.Demarrer.Name = "Demarrer"
        Me.Demarrer.Size = New System.Drawing.Size(90, 24)
        Me.Demarrer.Text = "Démarrer"
        '
        'ws3650
        '
        Me.ws3650.AutoSize = True
        Me.ws3650.Location = New System.Drawing.Point(12, 45)
        Me.ws3650.Name = "ws3650"
        Me.ws3650.Text = "WS3650"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Dernier enregistrement en base :"
        '
        'LastDBRecTZ
        '
        Me.LastDBRecTZ.Location = New System.Drawing.Point(230, 77)
        Me.LastDBRecTZ.Name = "LastDBRecTZ"
        Me.LastDBRecTZ.ReadOnly = True
        Me.LastDBRecTZ.Size = New System.Drawing.Size(120, 20)
        '
        'LastDBTstamp
        '
        Me.LastDBTstamp.Location = New System.Drawing.Point(360, 77)
        Me.LastDBTstamp.Name = "LastDBTstamp"
        Me.LastDBTstamp.ReadOnly = True
        Me.LastDBTstamp.Size = New System.Drawing.Size(120, 20)
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 110)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Dernier enregistrement du fichier :"
        '
        'LastFichRecTZ
        '
        Me.LastFichRecTZ.Location = New System.Drawing.Point(230, 107)
        Me.LastFichRecTZ.Name = "LastFichRecTZ"
        Me.LastFichRecTZ.ReadOnly = True
        Me.LastFichRecTZ.Size = New System.Drawing.Size(120, 20)
        '
        'LastFichTstamp
        '
        Me.LastFichTstamp.Location = New System.Drawing.Point(360, 107)
        Me.LastFichTstamp.Name = "LastFichTstamp"
        Me.LastFichTstamp.ReadOnly = True
        Me.LastFichTstamp.Size = New System.Drawing.Size(120, 20)
        '
        'Donnees
        '
        Me.Donnees.Location = New System.Drawing.Point(12, 140)
        Me.Donnees.Multiline = True
        Me.Donnees.Name = "Donnees"
        Me.Donnees.ReadOnly = True
        Me.Donnees.Size = New System.Drawing.Size(468, 250)
        '
        'Timer1
        '
        Me.Timer1.Interval = 60000
        '
        'formexe
        '
        Me.ClientSize = New System.Drawing.Size(492, 402)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.NomFichier)
        Me.Controls.Add(Me.Demarrer)
        Me.Controls.Add(Me.ws3650)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LastDBRecTZ)
        Me.Controls.Add(Me.LastDBTstamp)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.LastFichRecTZ)
        Me.Controls.Add(Me.LastFichTstamp)
        Me.Controls.Add(Me.Donnees)
        Me.Name = "formexe"
        Me.Text = "WS36002SQL"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NomFichier As System.Windows.Forms.TextBox
    Friend WithEvents Demarrer As System.Windows.Forms.Button
    Friend WithEvents ws3650 As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LastDBRecTZ As System.Windows.Forms.TextBox
    Friend WithEvents LastDBTstamp As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LastFichRecTZ As System.Windows.Forms.TextBox
    Friend WithEvents LastFichTstamp As System.Windows.Forms.TextBox
    Friend WithEvents Donnees As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
