Option Strict Off
Option Explicit On

Partial Class FrmConfig
    Inherits System.Windows.Forms.Form

    Friend WithEvents ComboPort As System.Windows.Forms.ComboBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        MyBase.Dispose(Disposing)
    End Sub
    Friend WithEvents PhoneEdition As System.Windows.Forms.RadioButton
    Friend WithEvents PPCGSM As System.Windows.Forms.RadioButton
    Friend WithEvents ActivePECallerID As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboPort = New System.Windows.Forms.ComboBox
        Me.PhoneEdition = New System.Windows.Forms.RadioButton
        Me.PPCGSM = New System.Windows.Forms.RadioButton
        Me.ActivePECallerID = New System.Windows.Forms.CheckBox
        '
        'ComboPort
        '
        Me.ComboPort.Location = New System.Drawing.Point(24, 128)
        Me.ComboPort.Size = New System.Drawing.Size(200, 21)
        '
        'PhoneEdition
        '
        Me.PhoneEdition.Location = New System.Drawing.Point(8, 24)
        Me.PhoneEdition.Size = New System.Drawing.Size(144, 16)
        Me.PhoneEdition.Text = "PhoneEdition"
        '
        'PPCGSM
        '
        Me.PPCGSM.Location = New System.Drawing.Point(8, 104)
        Me.PPCGSM.Size = New System.Drawing.Size(144, 16)
        Me.PPCGSM.Text = "PocketPc + GSM"
        '
        'ActivePECallerID
        '
        Me.ActivePECallerID.Location = New System.Drawing.Point(24, 48)
        Me.ActivePECallerID.Size = New System.Drawing.Size(128, 16)
        Me.ActivePECallerID.Text = "Active PECallerID"
        '
        'FrmConfig
        '
        Me.Controls.Add(Me.ActivePECallerID)
        Me.Controls.Add(Me.PPCGSM)
        Me.Controls.Add(Me.PhoneEdition)
        Me.Controls.Add(Me.ComboPort)
        Me.Text = "PECaller"

    End Sub

End Class
