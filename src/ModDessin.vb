Module ModDessin
    Public Structure CalaisType
        Dim Droite As Single
        Dim Gauche As Single
        Dim Haut As Single
        Dim Bas As Single
    End Structure

    ''' <summary>
    ''' One entry holds position, size, colours, two fonts and FnType. TouchesContacts stores these.
    ''' </summary>
    Public Structure Touches
        Dim index As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim Largeur As Integer
        Dim Hauteur As Integer
        Dim FgColor As System.Drawing.Color
        Dim BkColor As System.Drawing.Color
        Dim BkColorSmallTag As System.Drawing.Color
        Dim FgColorSmallTag As System.Drawing.Color
        Dim BkColorBigTag As System.Drawing.Color
        Dim FgColorBigTag As System.Drawing.Color
        Dim FntSmallTag As System.Drawing.Font
        Dim FntBigTag As System.Drawing.Font
        Dim FnType As String
        Dim FonctionNum As Boolean
    End Structure
End Module
