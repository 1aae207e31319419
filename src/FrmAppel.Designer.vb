Partial Class FrmAppel
    Inherits System.Windows.Forms.Form

    'La méthode substituée Dispose du formulaire effectue un nettoyage de la liste des composants.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then wGraphics.Dispose()
        If disposing And Not PapierAppel Is Nothing Then PapierAppel.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ClientSize = New System.Drawing.Size(215, 225)
        Me.Location = New System.Drawing.Point(-300, 50)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "PECaller"
    End Sub

End Class
