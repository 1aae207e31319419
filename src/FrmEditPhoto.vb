' Edits the display name and photo of the contact whose id is in ModPeCaller.AppelEnCours and
' writes the result through ModData. On load it fetches the stored record and the Outlook contact.
' GenerePapierEditPhoto then paints a bitmap with the thumbnail and an OK button, sizes the form
' to it, and places the TextAffiche box between the two. Mouse-ups are sorted by height: the top
' band picks a photo and repaints, and anything below the text box saves and closes.
Imports Microsoft.WindowsCE.Forms
Public Class FrmEditPhoto

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        'Ajoutez une initialisation quelconque après l'appel InitializeComponent()

    End Sub

    Dim wGraphics As System.Drawing.Graphics = Me.CreateGraphics()
    Dim OutlookEncours As ModOutlook.ContactOutlook
    Dim ContactEnCours As ModOutlook.ValContact
    Dim PapierEditPhoto As Bitmap
    Dim Loader As Boolean
    ''' <summary>
    ''' Text shown when the bitmap was last generated; compared on OK to detect a rename.
    ''' </summary>
    Dim TexteTempo As String
    ''' <summary>
    ''' Once True it stays True, and OK then adds a record instead of modifying one.
    ''' </summary>
    Dim NewContact As Boolean
    Private Sub FrmEditPhoto_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Loader = False
        ContactEnCours = ModData.RetrouveContactByOutlook(ModPeCaller.AppelEnCours)
        OutlookEncours = ModOutlook.RetrouveContactOutlook(ModPeCaller.AppelEnCours)
        GenerePapierEditPhoto()
        Loader = True
        ReDraw()
    End Sub
    Private Function GenerePapierEditPhoto()
        Dim attr As New System.Drawing.Imaging.ImageAttributes
        Dim ImageRectangle As Rectangle
        Dim VignetteAppel As Bitmap
        attr.SetColorKey(Color.Red, Color.Red)

        If ContactEnCours.NomAffiche <> "" Then
            VignetteAppel = ModDessin.CreationVignette(ContactEnCours.NomAffiche, ContactEnCours.Photo)
            TextAffiche.Text = ContactEnCours.NomAffiche
        Else
            VignetteAppel = ModDessin.CreationVignette(OutlookEncours.FileAs, ContactEnCours.Photo)
            TextAffiche.Text = OutlookEncours.FileAs
        End If
        TexteTempo = TextAffiche.Text
        ' Height stacks the thumbnail, the text box and the button, plus 25 pixels of margin;
        ' width is one background tile.
        Dim HauteurPage As Integer = VignetteAppel.Height + TextAffiche.Height + ImToucheEdit.Height + 25
        Dim LargeurPage As Integer = ImPapier.Width
        If Not PapierEditPhoto Is Nothing Then PapierEditPhoto.Dispose()
        PapierEditPhoto = New Bitmap(LargeurPage, HauteurPage)
        Dim GrPapier As Graphics = Graphics.FromImage(PapierEditPhoto)

        For x As Integer = 0 To PapierEditPhoto.Width Step ImPapier.Width
            For y As Integer = 0 To PapierEditPhoto.Height Step ImPapier.Height
                GrPapier.DrawImage(ImPapier, x, y)
            Next
        Next
        ImageRectangle.X = (ImPapier.Width / 2) - (VignetteAppel.Width / 2)
        ImageRectangle.Y = 5
        ImageRectangle.Width = VignetteAppel.Width
        ImageRectangle.Height = VignetteAppel.Height
        GrPapier.DrawImage(VignetteAppel, ImageRectangle, 0, 0, VignetteAppel.Width, VignetteAppel.Height, GraphicsUnit.Pixel, attr)
        ' The thumbnail starts at Y 5, so this leaves 5 pixels below it.
        TextAffiche.Top = VignetteAppel.Height + 10
        TextAffiche.Width = ImRouge.Width
        TextAffiche.Left = (PapierEditPhoto.Width / 2) - (TextAffiche.Width / 2)

        ' Draws the OK button 5 pixels below the text box, centred on the tile width.
        GrPapier.DrawImage(ModDessin.CreationToucheAppel("Ok", ImToucheEdit), CInt((ImPapier.Width / 2) - (ImToucheEdit.Width / 2)), TextAffiche.Top + TextAffiche.Height + 5)
        ModDessin.AjoutBordure(PapierEditPhoto)
        Me.Height = PapierEditPhoto.Height
        Me.Width = PapierEditPhoto.Width
        Me.Location = ModPeCaller.CentrerForm(Me)
        ' Centred horizontally, but pinned 27 pixels from the top.
        Me.Top = 27
        VignetteAppel.Dispose()
        GrPapier.Dispose()

    End Function
    Private Sub ReDraw()
        If Loader Then
            wGraphics.DrawImage(PapierEditPhoto, 0, 0)
        End If
    End Sub

    Private Sub FrmEditPhoto_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ReDraw()
    End Sub

    Private Sub FrmEditPhoto_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Clicks above ImRouge.Height pick a photo, clicks below the text box act as OK, and
        ' clicks in between do nothing.
        If e.Y < ImRouge.Height Then
            OpenFileDialog1.InitialDirectory = CheminImage
            OpenFileDialog1.Filter = "*.jpg|*.jpg|*.gif|*.gif|*.bmp|*.bmp"
            OpenFileDialog1.ShowDialog()
            If OpenFileDialog1.FileName <> "" Then
                ' No stored name means no stored record, so the contact must be added on OK.
                If ContactEnCours.NomAffiche = "" Then
                    NewContact = True
                End If
                ContactEnCours.NomAffiche = TextAffiche.Text
                ContactEnCours.Photo = OpenFileDialog1.FileName
                ' Regenerating also resets TexteTempo to the current text, so a name typed before
                ' a photo is picked no longer counts as a rename. Typing "B" over "A" and then
                ' picking a photo ends in ModifContact, while typing "B" alone ends in
                ' AjouterContact.
                GenerePapierEditPhoto()
                CheminImage = OpenFileDialog1.InitialDirectory
                ReDraw()
            End If
        End If
        If e.Y > TextAffiche.Top + TextAffiche.Height Then
            ' As for a photo, an empty stored name means there is no record yet.
            If (TexteTempo <> TextAffiche.Text Or ContactEnCours.NomAffiche = "") And NewContact = False Then
                NewContact = True
            End If

            ContactEnCours.NomAffiche = TextAffiche.Text
            ' An empty photo field is stored as "*".
            If ContactEnCours.Photo = "" Then
                ContactEnCours.Photo = "*"
            End If
            If NewContact Then
                ContactEnCours.IdOutlook = AppelEnCours
                ModData.AjouterContact(ContactEnCours)
            Else
                ModData.ModifContact(ContactEnCours)
            End If
            ' Sets the shared ContactChanger flag before closing, as the delete path in FrmAppel
            ' also does.
            ContactChanger = True
            Me.Close()
        End If
    End Sub

    Private Sub TextAffiche_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextAffiche.GotFocus
        ' Turns on the soft keyboard whenever the name box gets focus.
        InputPanel1.Enabled = True
    End Sub
End Class
