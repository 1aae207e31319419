Partial Class FrmEditPhoto
    Inherits System.Windows.Forms.Form

    'La méthode substituée Dispose du formulaire effectue un nettoyage de la liste des composants.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then wGraphics.Dispose()
        If disposing And Not PapierEditPhoto Is Nothing Then PapierEditPhoto.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    Friend WithEvents TextAffiche As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TextAffiche = New System.Windows.Forms.TextBox
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        '
        'TextAffiche
        '
        Me.TextAffiche.Location = New System.Drawing.Point(15, 75)
        Me.TextAffiche.Size = New System.Drawing.Size(70, 20)
        Me.TextAffiche.Text = ""
        '
        'FrmEditPhoto
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ClientSize = New System.Drawing.Size(98, 140)
        Me.Controls.Add(Me.TextAffiche)
        Me.Location = New System.Drawing.Point(70, 27)
        Me.Menu = Me.MainMenu1
        Me.Text = "PECaller"

    End Sub

End Class
