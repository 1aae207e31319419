''' <summary>
''' Shows a call screen for the contact whose id is in AppelEnCours. On load it fetches the Outlook
''' contact and the stored record, fills eleven button descriptors in ToucheAppel, and paints one
''' off-screen bitmap holding a tiled background, the contact thumbnail and the buttons. All drawing
''' goes straight to the form through wGraphics by copying that bitmap, and only once Loader is set.
''' A mouse-up is hit-tested against ToucheAppel, and the index of the button hit picks the action.
''' Indexes 0 to 7 dial one of the contact's numbers and close, 8 opens the photo editor and
''' rebuilds the bitmap, 9 closes, and 10 deletes the record after confirmation.
''' </summary>
Public Class FrmAppel

    Public Sub New()
        MyBase.New()
        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()
        'Ajoutez une initialisation quelconque après l'appel InitializeComponent()
    End Sub

    ''' <summary>
    ''' Graphics for the form surface, created when the instance is built; ReDraw paints through it
    ''' rather than through the Paint event's Graphics.
    ''' </summary>
    Dim wGraphics As System.Drawing.Graphics = Me.CreateGraphics()
    Dim OutlookEncours As ModOutlook.ContactOutlook
    Dim ContactEnCours As ModOutlook.ValContact
    ''' <summary>
    ''' Off-screen image of the whole form; GenerePapierAppel disposes the previous one before
    ''' building a new one.
    ''' </summary>
    Dim PapierAppel As Bitmap
    ''' <summary>
    ''' Stays False until the load sequence has built PapierAppel, so Paint or Activated events
    ''' fired earlier draw nothing.
    ''' </summary>
    Dim Loader As Boolean
    ''' <summary>
    ''' Describes one button: its hit rectangle (X, Y, Width, Height), whether it responds, and the
    ''' image drawn when it is enabled (ImageOn) or disabled (Image).
    ''' </summary>
    Public Structure ValBouton
        Dim Text As String
        Dim X As Integer
        Dim Y As Integer
        Dim Height As Integer
        Dim Width As Integer
        Dim Enabled As Boolean
        Dim Visible As Boolean
        Dim Enfonce As Boolean
        Dim Image As Bitmap
        Dim ImageOn As Bitmap
        Public Sub New(ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Height As Integer, ByVal Width As Integer, ByVal Enabled As Boolean, ByVal Visible As Boolean, ByVal Enfonce As Boolean, ByVal Image As Bitmap, ByVal ImageOn As Bitmap)
            Me.Text = Text
            Me.X = X
            Me.Y = Y
            Me.Height = Height
            Me.Width = Width
            Me.Enabled = Enabled
            Me.Visible = Visible
            Me.Enfonce = Enfonce
            Me.Image = Image
            Me.ImageOn = ImageOn
        End Sub
    End Structure
    ''' <summary>
    ''' Eleven slots, indexes 0 to 10; the index is the action code that FrmAppel_MouseUp switches
    ''' on.
    ''' </summary>
    Dim ToucheAppel(10) As ValBouton


    ''' <summary>
    ''' Order matters here. The buttons need OutlookEncours to decide which are enabled, and the
    ''' bitmap needs the buttons' images. The form is centred a second time because its size becomes
    ''' 225 by 215 only once the bitmap exists.
    ''' </summary>
    Private Sub FrmAppel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Loader = False
        Me.Location = CentrerForm(Me)
        OutlookEncours = ModOutlook.RetrouveContactOutlook(AppelEnCours)
        ContactEnCours = ModData.RetrouveContactByOutlook(AppelEnCours)
        DefinitionToucheAppel()
        GenerePapierAppel()
        Me.Height = PapierAppel.Height
        Me.Width = PapierAppel.Width
        Me.Location = CentrerForm(Me)
        Loader = True
        ReDraw()
    End Sub

    Private Sub FrmAppel_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ReDraw()
    End Sub

    Private Sub FrmAppel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim ToucheClick As Integer
        ' Returns -1 for a click on no button or on a disabled one; that value matches no Case, so
        ' nothing happens.
        ToucheClick = TestToucheAppel(e.X, e.Y)
        Select Case ToucheClick
            Case 0
                Telephone(OutlookEncours.MobileTelephoneNumber)
            Case 1
                Telephone(OutlookEncours.HomeTelephoneNumber)
            Case 2
                Telephone(OutlookEncours.CarTelephoneNumber)
            Case 3
                Telephone(OutlookEncours.Home2TelephoneNumber)
            Case 4
                Telephone(OutlookEncours.RadioTelephoneNumber)
            Case 5
                Telephone(OutlookEncours.BusinessTelephoneNumber)
            Case 6
                Telephone(OutlookEncours.AssistantTelephoneNumber)
            Case 7
                Telephone(OutlookEncours.Business2TelephoneNumber)
            Case 8
                ' The editor reads AppelEnCours itself and saves its changes, so both records are
                ' fetched again afterwards and the thumbnail shows the new name and photo. The hit
                ' areas set by DefinitionToucheAppel are not rebuilt here.
                Dim FEdit As New FrmEditPhoto
                FEdit.ShowDialog()
                FEdit.Dispose()
                ModData.EnregistrerData()
                OutlookEncours = ModOutlook.RetrouveContactOutlook(AppelEnCours)
                ContactEnCours = ModData.RetrouveContactByOutlook(AppelEnCours)
                GenerePapierAppel()
                ReDraw()
            Case 9
                Me.Close()
            Case 10
                ' Only a Yes answer deletes the record, saves, and sets the shared ContactChanger
                ' flag before closing.
                Dim Ok As Integer = MsgBox("Effacer la fiche:" & ContactEnCours.NomAffiche & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation)
                If Ok = vbYes Then
                    ModData.EffaceContact(OutlookEncours.IdOutlook)
                    ModData.EnregistrerData()
                    ContactChanger = True
                    Me.Close()
                End If
        End Select
    End Sub

    Private Sub FrmAppel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ReDraw()
    End Sub
    ''' <summary>
    ''' Paints the full call screen into a new 225 by 215 bitmap. It draws the background tiles,
    ''' then the contact thumbnail with pure red keyed as transparent, then the buttons in their
    ''' enabled or grey image, then a border.
    ''' </summary>
    Private Function GenerePapierAppel()
        Dim X, Y As Integer
        Dim attr As New System.Drawing.Imaging.ImageAttributes
        Dim ImageRectangle As Rectangle
        Dim HauteurForm, LargeurForm As Integer
        Dim VignetteAppel As Bitmap
        attr.SetColorKey(Color.Red, Color.Red)
        HauteurForm = 215
        LargeurForm = 225
        If Not PapierAppel Is Nothing Then PapierAppel.Dispose()
        PapierAppel = New Bitmap(LargeurForm, HauteurForm)
        Dim GrPapier As Graphics = Graphics.FromImage(PapierAppel)
        ' Both loops include the edge value, so the last tile in a row starts before the edge and
        ' is clipped; with a 100-pixel tile, X takes 0, 100 and 200.
        For X = 0 To PapierAppel.Width Step ImPapier.Width
            For Y = 0 To PapierAppel.Height Step ImPapier.Height
                GrPapier.DrawImage(ImPapier, X, Y)
            Next
        Next

        ' The stored display name wins; the Outlook FileAs name is used only when no name is
        ' stored.
        If ContactEnCours.NomAffiche <> "" Then
            VignetteAppel = ModDessin.CreationVignette(ContactEnCours.NomAffiche, ContactEnCours.Photo)
        Else
            VignetteAppel = ModDessin.CreationVignette(OutlookEncours.FileAs, ContactEnCours.Photo)
        End If
        ' The Double result is rounded when it is assigned to the Integer field.
        ImageRectangle.X = 40 - (ImRouge.Width / 2)
        ImageRectangle.Y = 10
        ImageRectangle.Width = VignetteAppel.Width
        ImageRectangle.Height = VignetteAppel.Height
        GrPapier.DrawImage(VignetteAppel, ImageRectangle, 0, 0, VignetteAppel.Width, VignetteAppel.Height, GraphicsUnit.Pixel, attr)
        VignetteAppel.Dispose()
        Dim DerniereTouche As Integer
        ' Index 10 is drawn only when AffichageToucheEfface is set. Index 8 is skipped because its
        ' picture is the thumbnail drawn just above.
        If AffichageToucheEfface Then
            DerniereTouche = 10
        Else
            DerniereTouche = 9
        End If
        For X = 0 To DerniereTouche
            If X <> 8 Then
                If ToucheAppel(X).Enabled Then
                    GrPapier.DrawImage(ToucheAppel(X).ImageOn, ToucheAppel(X).X, ToucheAppel(X).Y)
                Else
                    GrPapier.DrawImage(ToucheAppel(X).Image, ToucheAppel(X).X, ToucheAppel(X).Y)
                End If
            End If
        Next
        ModDessin.AjoutBordure(PapierAppel)
        GrPapier.Dispose()
    End Function
    ''' <summary>
    ''' Copies the prepared bitmap to the form's origin; does nothing before Loader is set.
    ''' </summary>
    Private Sub ReDraw()
        If Loader Then
            wGraphics.DrawImage(PapierAppel, 0, 0)
        End If
    End Sub
    ''' <summary>
    ''' The number buttons sit in two columns at X 80 and 150, with rows at Y 10, 60, 110 and 160.
    ''' Each is 66 by 45, leaving 4 pixels between columns and 5 between rows. A number button is
    ''' enabled only when its number is not empty. Exit (9) and Delete (10) share a column at X 10.
    ''' </summary>
    Private Function DefinitionToucheAppel()
        ToucheAppel(0).ImageOn = ModDessin.CreationToucheAppel("Mobile", ImToucheAppel)
        ToucheAppel(0).Image = ModDessin.CreationToucheAppel("Mobile", ImToucheAppelGris)
        ToucheAppel(0).X = 80
        ToucheAppel(0).Y = 10
        ToucheAppel(0).Width = 66
        ToucheAppel(0).Height = 45
        ToucheAppel(0).Enabled = Not (OutlookEncours.MobileTelephoneNumber = "")
        ToucheAppel(1).ImageOn = ModDessin.CreationToucheAppel("Home", ImToucheAppel)
        ToucheAppel(1).Image = ModDessin.CreationToucheAppel("Home", ImToucheAppelGris)
        ToucheAppel(1).X = 150
        ToucheAppel(1).Y = 10
        ToucheAppel(1).Width = 66
        ToucheAppel(1).Height = 45
        ToucheAppel(1).Enabled = Not (OutlookEncours.HomeTelephoneNumber = "")
        ToucheAppel(2).ImageOn = ModDessin.CreationToucheAppel("Car", ImToucheAppel)
        ToucheAppel(2).Image = ModDessin.CreationToucheAppel("Car", ImToucheAppelGris)
        ToucheAppel(2).X = 80
        ToucheAppel(2).Y = 60
        ToucheAppel(2).Width = 66
        ToucheAppel(2).Height = 45
        ToucheAppel(2).Enabled = Not (OutlookEncours.CarTelephoneNumber = "")
        ToucheAppel(3).ImageOn = ModDessin.CreationToucheAppel("Home 2", ImToucheAppel)
        ToucheAppel(3).Image = ModDessin.CreationToucheAppel("Home 2", ImToucheAppelGris)
        ToucheAppel(3).X = 150
        ToucheAppel(3).Y = 60
        ToucheAppel(3).Width = 66
        ToucheAppel(3).Height = 45
        ToucheAppel(3).Enabled = Not (OutlookEncours.Home2TelephoneNumber = "")
        ToucheAppel(4).ImageOn = ModDessin.CreationToucheAppel("Radio Tel", ImToucheAppel)
        ToucheAppel(4).Image = ModDessin.CreationToucheAppel("Radio Tel", ImToucheAppelGris)
        ToucheAppel(4).X = 80
        ToucheAppel(4).Y = 110
        ToucheAppel(4).Width = 66
        ToucheAppel(4).Height = 45
        ToucheAppel(4).Enabled = Not (OutlookEncours.RadioTelephoneNumber = "")
        ToucheAppel(5).ImageOn = ModDessin.CreationToucheAppel("Work", ImToucheAppel)
        ToucheAppel(5).Image = ModDessin.CreationToucheAppel("Work", ImToucheAppelGris)
        ToucheAppel(5).X = 150
        ToucheAppel(5).Y = 110
        ToucheAppel(5).Width = 66
        ToucheAppel(5).Height = 45
        ToucheAppel(5).Enabled = Not (OutlookEncours.BusinessTelephoneNumber = "")

        ToucheAppel(6).ImageOn = ModDessin.CreationToucheAppel("Assistant", ImToucheAppel)
        ToucheAppel(6).Image = ModDessin.CreationToucheAppel("Assistant", ImToucheAppelGris)
        ToucheAppel(6).X = 80
        ToucheAppel(6).Y = 160
        ToucheAppel(6).Width = 66
        ToucheAppel(6).Height = 45
        ToucheAppel(6).Enabled = Not (OutlookEncours.AssistantTelephoneNumber = "")
        ToucheAppel(7).ImageOn = ModDessin.CreationToucheAppel("Work 2", ImToucheAppel)
        ToucheAppel(7).Image = ModDessin.CreationToucheAppel("Work 2", ImToucheAppelGris)
        ToucheAppel(7).X = 150
        ToucheAppel(7).Y = 160
        ToucheAppel(7).Width = 66
        ToucheAppel(7).Height = 45
        ToucheAppel(7).Enabled = Not (OutlookEncours.Business2TelephoneNumber = "")

        ' Index 8 is the thumbnail. Its hit area starts at (8, 8), takes the thumbnail's own size,
        ' and is always enabled.
        If ContactEnCours.NomAffiche <> "" Then
            ToucheAppel(8).ImageOn = ModDessin.CreationVignette(ContactEnCours.NomAffiche, ContactEnCours.Photo)
        Else
            ToucheAppel(8).ImageOn = ModDessin.CreationVignette(OutlookEncours.FileAs, ContactEnCours.Photo)
        End If
        ToucheAppel(8).Enabled = True
        ToucheAppel(8).X = 8
        ToucheAppel(8).Y = 8
        ToucheAppel(8).Width = ToucheAppel(8).ImageOn.Width
        ToucheAppel(8).Height = ToucheAppel(8).ImageOn.Height

        ToucheAppel(9).ImageOn = ModDessin.CreationToucheAppel("Sortir", ImToucheEdit)
        ToucheAppel(9).Enabled = True
        ToucheAppel(9).X = 10
        ToucheAppel(9).Y = 160
        ToucheAppel(9).Width = 66
        ToucheAppel(9).Height = 45
        ' When AffichageToucheEfface is off, slot 10 keeps default values: zero size and Enabled
        ' False, so it can never be hit.
        If AffichageToucheEfface Then
            ToucheAppel(10).ImageOn = ModDessin.CreationToucheAppel("Supprimer", ImToucheEdit)
            ToucheAppel(10).Enabled = True
            ToucheAppel(10).X = 10
            ToucheAppel(10).Y = 110
            ToucheAppel(10).Width = 66
            ToucheAppel(10).Height = 45
        End If
    End Function
    ''' <summary>
    ''' Scans indexes 0 to 10 in order and returns the first whose rectangle strictly contains the
    ''' point. Edges do not count, so the Mobile button (X 80, width 66) accepts X from 81 to 145.
    ''' Reaching a disabled button stops the scan and yields -1.
    ''' </summary>
    Private Function TestToucheAppel(ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Z As Integer
        For Z = 0 To 10
            If X > ToucheAppel(Z).X And X < (ToucheAppel(Z).X + ToucheAppel(Z).Width) Then
                If Y > ToucheAppel(Z).Y And Y < (ToucheAppel(Z).Y + ToucheAppel(Z).Height) Then
                    If ToucheAppel(Z).Enabled = False Then Exit For
                    Return Z
                End If
            End If
        Next
        ' Reached only when no enabled button was hit.
        ModPeCaller.DoEvents()
        Return -1
    End Function
    ''' <summary>
    ''' Dials the number after FiltreNum processes it. It then replaces the shared
    ''' ModOutlook.LesContactOutlook with a new one-element array before closing the form.
    ''' </summary>
    Private Sub Telephone(ByVal LeNum As String)
        Phone.MakeCall(FiltreNum(LeNum))
        ModOutlook.LesContactOutlook = New ModOutlook.ContactOutlook(0) {}
        Me.Close()

    End Sub

End Class
