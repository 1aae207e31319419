Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then wGraphics.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    Friend WithEvents Button1 As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(20, 15)
        Me.Button1.Size = New System.Drawing.Size(35, 25)
        Me.Button1.Text = "Button1"
        Me.Button1.Visible = False
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(240, 303)
        Me.Controls.Add(Me.Button1)
        Me.Text = "PECaller"

    End Sub

End Class
