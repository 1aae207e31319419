' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the device's soft keyboard: there is none
' here, so Enabled is only kept.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class
End Namespace
