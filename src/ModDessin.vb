' Renders the bitmaps the contact screens are drawn from: embedded image resources, photo tiles
' with a name label, whole contact sheets, the A–Z key strip, contact cards and call buttons.
' RetailleImage scales a photo and frames it with red edges, CreationVignette puts that photo and
' a label from CreationEtiquette onto a copy of ImRouge, and GenerePlancheContact lays such tiles
' out column by column into PlancheContact while recording each tile's rectangle in
' TouchesContacts. Pure red works as a transparency key wherever tiles are composited, through
' DrawImageT or ImageAttributes.SetColorKey. PosGridY and ImagesHauteur must be set before the
' sheets are generated, and CreationGridContact reads PlancheContact, so GenerePlancheContact has
' to run first.
Imports System.IO
Imports System.Drawing.Imaging

Module ModDessin

    ''' <summary>
    ''' PlancheContact and PapierOutlook are rebuilt by GenerePlancheContact and
    ''' GenerePapierOutlook, and CreationGridContact takes its width from PlancheContact.
    ''' </summary>
    Public PhotoInconnu, PapierOutlook, PlancheContact, GridOutlook, GridContact As Bitmap

    ''' <summary>
    ''' Embedded resources are decoded once, when the module is first used. A resource name that
    ''' does not match makes GetManifestResourceStream return Nothing and the Bitmap constructor
    ''' throw, which fails module initialisation. The trailing comments give the expected pixel
    ''' sizes.
    ''' </summary>
    Public ImPapier As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImPapier.jpg")) '480x640
    Public ImEtiquette As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImEtiquette.gif")) '99x17
    Public ImEtiquetteHaut As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImEtiquetteHaut.gif")) '99x3
    Public ImEtiquetteMilieu As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImEtiquetteMilieu.gif")) '99x11
    Public ImEtiquetteBas As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImEtiquetteBas.gif")) '99x3
    Public ImInconnu As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImInconnu.gif")) '240x320 avec des lignes rouges
    Public ImRouge As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImRouge.gif")) '120x180
    Public ImGrid As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImGrid.jpg")) '25x25
    Public ImToucheOn As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImToucheOn.jpg")) '39x36
    Public ImToucheOff As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImToucheOff.jpg")) '39x36
    Public ImOutlook As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImOutlook.gif")) '100x147
    ''' <summary>
    ''' Has 27 entries. CreationGridOutlook fills indexes 0 to 25 and reads Enabled from each of
    ''' them.
    ''' </summary>
    Public TouchesOutlook(26) As Touches 'Une structure Touche par page Outlook (barre Alphabetique)
    ''' <summary>
    ''' Top of the grid strip on the form. The contact sheets and PapierOutlook are made this tall,
    ''' AfficheVersion writes from this height, and the Y of each letter key includes it, so it must
    ''' be set before those routines run.
    ''' </summary>
    Public PosGridY As Integer

    Public ImMobile As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImMobile.gif")) '100*100
    Public ImAssistant As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImAssistant.gif")) '100*100
    Public ImBureau1 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImBureau1.gif")) '100*100
    Public ImBureau2 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImBureau2.gif")) '100*100
    Public ImMaison1 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImMaison1.gif")) '100*100
    Public ImMaison2 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImMaison2.gif")) '100*100
    Public ImVoiture1 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImVoiture1.gif")) '100*100
    Public ImVoiture2 As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImVoiture2.gif")) '100*100
    Public ImSortir As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImSortir.gif")) '100*100
    Public ImToucheEdit As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImToucheAppel.gif")) '120*180
    Public ImToucheAppel As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImToucheAppel.gif")) '120*180
    Public ImToucheAppelGris As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImToucheAppelGris.gif")) '120*180
    Public ImOk As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImOk.gif")) '100*100
    Public ImCroixRouge As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("PECaller.ImCroixrouge.gif")) '100*100

    ''' <summary>
    ''' Grows Image by 2 pixels on every side. The picture is copied at (2,2) into a bitmap 4 pixels
    ''' wider and taller whose margin stays blank, the old bitmap is disposed, and ByRef repoints
    ''' the caller's variable at the new one. Any other reference to the old bitmap is left pointing
    ''' at a disposed image. A 100x100 input gives 104x104.
    ''' </summary>
    Public Sub AjoutBordure(ByRef Image As Bitmap)
        Dim GrImage As Graphics
        Dim ImRes As New Bitmap(Image.Width + 4, Image.Height + 4)
        GrImage = Graphics.FromImage(ImRes)
        GrImage.DrawImage(Image, 2, 2)
        Image.Dispose()
        Image = ImRes
        GrImage.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one contact tile. A photo scaled by RetailleImage sits centred horizontally above a
    ''' name label from CreationEtiquette, both drawn on a fresh copy of ImRouge so its red
    ''' background can be keyed out later. When Image is the literal "ImOutlook" the built-in
    ''' ImOutlook picture is used instead; otherwise Image is a file path or "*".
    ''' </summary>
    Public Function CreationVignette(ByVal Titre As String, ByVal Image As String) As Image
        ' This local shadows the module's ImEtiquette, which is why the module bitmap is reached
        ' below as ModDessin.ImEtiquette.
        Dim ImEtiquette As Bitmap
        Dim ImVignette As Bitmap
        Dim ImRes As Bitmap
        Dim grImage As Graphics

        If Image = "ImOutlook" Then
            ImVignette = ImOutlook
        Else
            ' The photo's longer side is the tile height minus the label and a 1-pixel gap. With a
            ' 180-pixel tile and a 17-pixel label that gives 162.
            ImVignette = RetailleImage(Image, ImRouge.Height - (ModDessin.ImEtiquette.Height + 1))
        End If

        ImEtiquette = CreationEtiquette(Titre)

        'Dessin de la vignette sur l'image Rouge
        ImRes = New Bitmap(ImRouge)
        grImage = Graphics.FromImage(ImRes)

        ' Photo, gap and label are centred vertically as one block. With 180, 162 and 17 the free
        ' space is 1 pixel, and (180-179)/2 = 0.5 rounds to 0 when stored in the Integer.
        Dim PosY As Integer = (ImRouge.Height - (ImVignette.Height + ImEtiquette.Height)) / 2
        grImage.DrawImage(ImVignette, CInt((ImRouge.Width - (ImVignette.Width)) / 2), PosY)
        ' The label spans the full tile width from x 0 and starts one pixel below the photo.
        grImage.DrawImage(ImEtiquette, 0, PosY + ImVignette.Height + 1)
        grImage.Dispose()

        CreationVignette = ImRes
    End Function

    ''' <summary>
    ''' Scales with gray shadow edges, as the three-argument overload describes.
    ''' </summary>
    Public Function RetailleImage(ByVal Image As String, ByVal TailleImage As Integer) As Image
        Return RetailleImage(Image, TailleImage, Color.Gray)
    End Function

    ''' <summary>
    ''' As above, with Couleur for the shadow edges.
    ''' </summary>
    Public Function RetailleImage(ByVal Image As String, ByVal TailleImage As Integer, ByVal Couleur As Color) As Image
        Dim ImRegler As Bitmap
        Dim ImSource As Bitmap
        Dim GrImage As Graphics
        Dim RectDest As Rectangle
        Dim ImAttr As ImageAttributes
        Dim LigneRouge As Pen

        ' A path of "*", or one that does not exist on disk, falls back to a copy of ImInconnu, so
        ' a tile is drawn even for contacts without a usable photo.
        If Image = "*" Then
            ImSource = New Bitmap(ImInconnu)
        Else
            If File.Exists(Image) Then
                ImSource = New Bitmap(Image)
            Else
                ImSource = New Bitmap(ImInconnu)
            End If
        End If

        ' The longer side is set to TailleImage and the other side follows the aspect ratio,
        ' rounded when stored; a square counts as portrait. A 240x320 source at 162 gives Ratio
        ' 0.75 and a width of 121.5, stored as 122. A 640x480 source gives a height of 162/1.333…
        ' = 121.5, also stored as 122.
        Dim Ratio As Double = ImSource.Width / ImSource.Height
        Dim HauteurImage, LargeurImage As Integer
        If ImSource.Height >= ImSource.Width Then
            'portrait
            HauteurImage = TailleImage
            LargeurImage = HauteurImage * Ratio
        Else
            'paysage
            LargeurImage = TailleImage
            HauteurImage = LargeurImage / Ratio
        End If

        ImRegler = New Bitmap(LargeurImage, HauteurImage)
        GrImage = Graphics.FromImage(ImRegler)
        ImAttr = New ImageAttributes
        ' The photo is stretched into the inner rectangle 2 pixels in from each edge, leaving that
        ' border for the frame lines. No colour key is set on ImAttr, so every source pixel is
        ' copied, pure red included.
        RectDest.X = 2 : RectDest.Y = 2 : RectDest.Width = LargeurImage - 4 : RectDest.Height = HauteurImage - 4
        GrImage.DrawImage(ImSource, RectDest, 0, 0, ImSource.Width, ImSource.Height, GraphicsUnit.Pixel, ImAttr)

        'Dessin de la ligne rouge
        LigneRouge = New Pen(Couleur)
        ' Right and bottom edges in Couleur draw a shadow. The red top and left edges and the two corner
        ' pixels are keyed out when the tile is drawn with the red color key, so the photo appears
        ' to float.
        GrImage.DrawLine(LigneRouge, ImRegler.Width - 1, 2, ImRegler.Width - 1, ImRegler.Height)
        GrImage.DrawLine(LigneRouge, 2, ImRegler.Height - 1, ImRegler.Width - 1, ImRegler.Height - 1)
        LigneRouge.Color = Color.Red
        GrImage.DrawLine(LigneRouge, 0, 0, ImRegler.Width - 1, 0)
        GrImage.DrawLine(LigneRouge, 0, 0, 0, ImRegler.Height - 1)
        GrImage.DrawLine(LigneRouge, 0, ImRegler.Height - 1, 1, ImRegler.Height - 1)
        GrImage.DrawLine(LigneRouge, ImRegler.Width - 1, 0, ImRegler.Width - 1, 1)

        GrImage.Dispose()
        RetailleImage = ImRegler
    End Function

    ''' <summary>
    ''' Draws Image at X, Y scaled by Zoom, with pure red keyed out.
    ''' </summary>
    Public Sub DrawImageT(ByVal Gr As Graphics, ByVal Image As Image, ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Single)
        Dim ImAttr As New ImageAttributes
        ' The low and high key are the same colour, so only exact (255,0,0) becomes transparent
        ' and nearby reds stay visible.
        ImAttr.SetColorKey(Color.Red, Color.Red)
        ' The destination size is the image size times Zoom, rounded by CInt; for example, a
        ' 120x180 tile at 0.5 becomes 60x90. The whole source image is always sampled.
        Gr.DrawImage(Image, New Rectangle(X, Y, CInt(Image.Width * Zoom), CInt(Image.Height * Zoom)), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, ImAttr)
    End Sub

    ''' <summary>
    ''' Returns a label as wide as ImRouge and as tall as the module label bitmap. That bitmap is
    ''' stretched across the full width, and Titre is written over it in 10-point bold.
    ''' </summary>
    Private Function CreationEtiquette(ByVal Titre As String) As Image
        Dim GrEtiquette As Graphics
        Dim ImEtiquette As Bitmap
        Dim RectDest As Rectangle
        Dim ImAttr As ImageAttributes
        Dim LaPolice As Font
        Dim CouleurNoir, CouleurGris As SolidBrush

        'Construction du support de l'étiquette
        ImEtiquette = New Bitmap(ImRouge.Width, ModDessin.ImEtiquette.Height)
        GrEtiquette = Graphics.FromImage(ImEtiquette)
        ImAttr = New ImageAttributes
        RectDest.X = 0 : RectDest.Y = 0 : RectDest.Width = ImRouge.Width : RectDest.Height = ModDessin.ImEtiquette.Height
        GrEtiquette.DrawImage(ModDessin.ImEtiquette, RectDest, 0, 0, ModDessin.ImEtiquette.Width, ModDessin.ImEtiquette.Height, GraphicsUnit.Pixel, ImAttr)

        'Ecriture
        LaPolice = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        CouleurGris = New SolidBrush(Color.DarkGray)
        CouleurNoir = New SolidBrush(Color.Black)
        Dim sz As SizeF = GrEtiquette.MeasureString(Titre, LaPolice)
        Dim PosX, PosY As Integer
        ' Text that fits with 5 pixels to spare is centred; for example, 80 pixels of text in a
        ' 120-pixel label starts at x 20. Longer text starts at x 3 and is cut off at the right
        ' edge.
        If sz.Width + 5 > ImEtiquette.Width Then
            PosX = 3
        Else
            PosX = (ImEtiquette.Width / 2) - (sz.Width / 2)
        End If
        ' Vertical centring uses the label height, so text taller than the label gets a negative
        ' PosY. The dark gray pass at PosX, PosY is drawn before the black pass one pixel up and
        ' left, so the gray shows as a shadow down and to the right.
        PosY = (ModDessin.ImEtiquette.Height / 2) - (sz.Height / 2)
        'Ombre
        GrEtiquette.DrawString(Titre, LaPolice, CouleurGris, PosX, PosY)
        'Ecriture
        GrEtiquette.DrawString(Titre, LaPolice, CouleurNoir, PosX - 1, PosY - 1)
        'Libération
        GrEtiquette.Dispose()
        CreationEtiquette = ImEtiquette
    End Function

    ''' <summary>
    ''' Writes two centred lines on wGraphics starting at PosGridY: first the program name with
    ''' LaVersion in 20-point bold, then a second line in 15-point bold. Each line is drawn in black
    ''' and then in blue one pixel up and left, so the black shows as a shadow. Centring uses
    ''' LaForme.Width, and the function always returns Nothing.
    ''' </summary>
    Public Function AfficheVersion(ByVal wGraphics As Graphics, ByVal LaForme As Form)
        Dim CouleurNoir As New SolidBrush(Color.Black)
        Dim CouleurBleu As New SolidBrush(Color.Blue)
        Dim LaPolice As New Font("Microsoft Sans Serif", 20, FontStyle.Bold)
        Dim Value As String = "PECaller " & LaVersion
        Dim sz As SizeF = wGraphics.MeasureString(Value, LaPolice)
        Dim PosX As Integer = (LaForme.Width / 2) - (sz.Width / 2)
        Dim PosY As Integer = PosGridY
        wGraphics.DrawString(Value, LaPolice, CouleurNoir, PosX, PosY)
        wGraphics.DrawString(Value, LaPolice, CouleurBleu, PosX - 1, PosY - 1)

        Dim LaPolice2 As New Font("Microsoft Sans Serif", 15, FontStyle.Bold)
        Value = "www.vendor.example"
        sz = wGraphics.MeasureString(Value, LaPolice2)
        PosX = (LaForme.Width / 2) - (sz.Width / 2)
        ' The second line starts one of its own text heights below the first, measured with the
        ' smaller font.
        PosY = PosY + (sz.Height)
        wGraphics.DrawString(Value, LaPolice2, CouleurNoir, PosX, PosY)
        wGraphics.DrawString(Value, LaPolice2, CouleurBleu, PosX - 1, PosY - 1)

        Return Nothing
    End Function

    ''' <summary>
    ''' Works like CreationEtiquette, but the background is the given strip (top, middle or bottom)
    ''' stretched to ImRouge.Width at the strip's own height. An empty Titre yields the bare strip.
    ''' FicheOutlook stacks these strips to build a card.
    ''' </summary>
    Private Function CreationEtiquetteSpecial(ByVal Titre As String, ByVal Image As Bitmap) As Image
        Dim GrEtiquette As Graphics
        Dim ImEtiquette As Bitmap
        Dim RectDest As Rectangle
        Dim ImAttr As ImageAttributes
        Dim LaPolice As Font
        Dim PosX, PosY As Integer
        Dim sz As SizeF
        Dim CouleurNoir, CouleurGris As SolidBrush

        'Construction du support de l'étiquette
        ImEtiquette = New Bitmap(ImRouge.Width, Image.Height)
        GrEtiquette = Graphics.FromImage(ImEtiquette)
        ImAttr = New ImageAttributes
        RectDest.X = 0 : RectDest.Y = 0 : RectDest.Width = ImRouge.Width : RectDest.Height = Image.Height
        GrEtiquette.DrawImage(Image, RectDest, 0, 0, ModDessin.ImEtiquette.Width, Image.Height, GraphicsUnit.Pixel, ImAttr)

        If Titre <> "" Then
            'Ecriture
            LaPolice = New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
            sz = GrEtiquette.MeasureString(Titre, LaPolice)
            ' Uses the same placement as CreationEtiquette: centred when the text fits with 5
            ' pixels to spare, otherwise from x 3, with the gray pass drawn before the black one
            ' offset up and left.
            If sz.Width + 5 > ImEtiquette.Width Then
                PosX = 3
            Else
                PosX = (ImEtiquette.Width / 2) - (sz.Width / 2)
            End If
            PosY = (Image.Height / 2) - (sz.Height / 2)
            'Ombre
            CouleurGris = New SolidBrush(Color.DarkGray)
            GrEtiquette.DrawString(Titre, LaPolice, CouleurGris, PosX, PosY) 'Ombre
            'Ecriture
            CouleurNoir = New SolidBrush(Color.Black)
            GrEtiquette.DrawString(Titre, LaPolice, CouleurNoir, PosX - 1, PosY - 1) 'texte
        End If
        'Libération
        GrEtiquette.Dispose()
        CreationEtiquetteSpecial = ImEtiquette
    End Function

    ''' <summary>
    ''' Builds a strip as wide as PlancheContact and as tall as ImGrid by repeating ImGrid from left
    ''' to right. PlancheContact must already exist, so GenerePlancheContact has to run first.
    ''' </summary>
    Public Function CreationGridContact(ByVal LaForme As Form) As Image
        Dim GrPapier As Graphics
        Dim ImPapier As Bitmap
        Dim LaPolice As New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        Dim CouleurNoir As New SolidBrush(Color.Black)
        Dim i As Integer
        Dim LargeurEcran As Integer = PlancheContact.Width
        'Création d'un Papier
        ImPapier = New Bitmap(LargeurEcran, ImGrid.Height)
        ' The loop runs up to LargeurEcran inclusive, so the last copy starts at or before the
        ' right edge and is clipped there, leaving no gap.
        GrPapier = Graphics.FromImage(ImPapier)

        'Construction du papier
        For i = 0 To LargeurEcran Step ImGrid.Width
            'Tampage du papier à la fois sur la zone "caller" et de chaque côté
            GrPapier.DrawImage(ImGrid, i, 0)
        Next

        'Libération
        GrPapier.Dispose()
        CreationGridContact = ImPapier

    End Function

    ''' <summary>
    ''' Rebuilds PlancheContact, the sheet of contact tiles, and TouchesContacts, one hit rectangle
    ''' per tile. Contacts come from the Contact table, excluding empty and "*" display names,
    ''' sorted by name. Tiles fill each column top to bottom, ImagesHauteur per column. A final
    ''' "Contacts" tile using ImOutlook always follows the last contact, with Id -1. The sheet is
    ''' PosGridY tall and at least the screen's working width.
    ''' </summary>
    Public Sub GenerePlancheContact()
        Dim LBoucle, HBoucle As Integer
        Dim NumContact As Integer, PosX As Integer, PosY As Integer
        Dim GrPlanche As Graphics
        Dim ImVignette As Bitmap
        Dim ImAttr As ImageAttributes
        Dim ValContact As New ValContact
        Dim TailleX, TailleY As Integer
        Dim RectDest As Rectangle
        Dim dt As New DataTable
        Dim row() As DataRow
        dt = DataPECaller.Tables("Contact")
        row = dt.Select("NomAffiche <> '' AND NomAffiche <> '*'", "NomAffiche ASC")
        ' This is the upper bound, that is the contact count minus one, or -1 when the select
        ' matches nothing. TouchesContacts is resized to this bound plus one, leaving the last
        ' slot for the Contacts tile.
        Dim taillelist As Integer = row.GetUpperBound(0)
        Dim PosCaseSupp As Integer
        ' PosCaseSupp is the gap between tiles: the height left over after ImagesHauteur tiles,
        ' divided by ImagesHauteur, plus 1. With PosGridY 400, ImagesHauteur 2 and 180-pixel tiles
        ' this gives (400-360)/2+1 = 21.
        PosCaseSupp = PosGridY - (ImagesHauteur * ImRouge.Height)
        PosCaseSupp = ((PosCaseSupp) / ImagesHauteur) + 1
        PosY = PosCaseSupp
        ImAttr = New ImageAttributes
        'transparence de l'image
        ImAttr.SetColorKey(Color.Red, Color.Red)
        'paint la box
        If row.GetUpperBound(0) > -1 Then
            'il y a des contacts
            ReDim TouchesContacts(taillelist + 1)
            Dim AjoutColonne1 As Integer
            If (taillelist + 1 Mod ImagesHauteur) > 0 Then AjoutColonne1 = 1 Else AjoutColonne1 = 0
            TailleY = PosGridY
            ' The width is the number of columns times (tile width + gap), plus one more gap. With
            ' 5 contacts and ImagesHauteur 2, AjoutColonne1 is 1 and columns = Int(5/2)+1 = 3.
            ' With 120-pixel tiles and a gap of 21 the width is 3×141+21 = 444, which is then
            ' raised to the screen width if smaller.
            TailleX = ((PosCaseSupp + ImRouge.Width) * (Int((taillelist + 1) / ImagesHauteur) + AjoutColonne1)) + PosCaseSupp
            'Si la taille du papier < largeur nom écran, fixer à largeur ecran
            If TailleX < Screen.PrimaryScreen.WorkingArea.Width Then TailleX = Screen.PrimaryScreen.WorkingArea.Width
            PlancheContact = New Bitmap(TailleX, TailleY)
            ' Both paper loops run up to the bitmap size inclusive, so the ImPapier copies cover
            ' the whole sheet and the last row and column are clipped.
            GrPlanche = Graphics.FromImage(PlancheContact)

            'Construction du papier
            For LBoucle = 0 To PlancheContact.Width Step ImPapier.Width
                For HBoucle = 0 To PlancheContact.Height Step ImPapier.Height
                    'Tampage du papier à la fois sur la zone "caller" et de chaque côté
                    GrPlanche.DrawImage(ImPapier, LBoucle, HBoucle)
                Next
            Next

            ' Placement starts one gap from the left and 1 pixel from the top.
            PosX = PosCaseSupp : PosY = 1

            For NumContact = 0 To taillelist
                ' Each row's display name, photo path and ids are copied out. The photo path goes
                ' to CreationVignette, which falls back to ImInconnu when the file is missing.
                ValContact.NomAffiche = row(NumContact).Item("NomAffiche")
                ValContact.Photo = row(NumContact).Item("Photo")
                ValContact.IdOutlook = row(NumContact).Item("IdOutlook")
                ValContact.IdContact = row(NumContact).Item("IdContact")
                ImVignette = CreationVignette(ValContact.NomAffiche, ValContact.Photo)
                ' The hit rectangle matches where the tile is drawn, in sheet coordinates, and
                ' carries the contact's IdOutlook as Id.
                TouchesContacts(NumContact).X = PosX : TouchesContacts(NumContact).Y = PosY : TouchesContacts(NumContact).Width = ImVignette.Width : TouchesContacts(NumContact).Height = ImVignette.Height : TouchesContacts(NumContact).Id = ValContact.IdOutlook
                RectDest.X = PosX : RectDest.Y = PosY : RectDest.Width = ImVignette.Width : RectDest.Height = ImVignette.Height
                GrPlanche.DrawImage(ImVignette, RectDest, 0, 0, ImVignette.Width, ImVignette.Height, GraphicsUnit.Pixel, ImAttr)
                PosY = PosY + ImRouge.Height + PosCaseSupp
                ' After ImagesHauteur tiles a new column begins. With 180-pixel tiles, a gap of 21
                ' and 2 rows, PosY goes 1, 202, 403; since 403 > 2×180+2×21 = 402, the next tile
                ' moves to the top of a column 141 pixels to the right.
                If PosY > (ImagesHauteur * ImRouge.Height) + (ImagesHauteur * PosCaseSupp) Then PosY = 1 : PosX = PosX + ImRouge.Width + PosCaseSupp
            Next
        Else
            ' With no contacts the sheet is only the paper background at screen width.
            TailleY = PosGridY
            TailleX = Screen.PrimaryScreen.WorkingArea.Width
            PlancheContact = New Bitmap(TailleX, TailleY)
            GrPlanche = Graphics.FromImage(PlancheContact)

            'Construction du papier
            For LBoucle = 0 To PlancheContact.Width Step ImPapier.Width
                For HBoucle = 0 To PlancheContact.Height Step ImPapier.Height
                    'Tampage du papier à la fois sur la zone "caller" et de chaque côté
                    GrPlanche.DrawImage(ImPapier, LBoucle, HBoucle)
                Next
            Next
        End If
        ' The Contacts tile takes the slot after the last contact, where the loop has already
        ' moved PosX and PosY. With no contacts it goes one gap in from the top-left corner
        ' instead.
        If taillelist < 0 Then PosX = PosCaseSupp : PosY = PosCaseSupp
        ' lecture de l'image
        ImVignette = CreationVignette("Contacts", "ImOutlook")
        ' The For loop leaves NumContact at taillelist+1, the spare slot. With no contacts
        ' NumContact stays 0.
        TouchesContacts(NumContact).X = PosX : TouchesContacts(NumContact).Y = PosY : TouchesContacts(NumContact).Width = ImVignette.Width : TouchesContacts(NumContact).Height = ImVignette.Height : TouchesContacts(NumContact).Id = -1
        RectDest.X = PosX : RectDest.Y = PosY : RectDest.Width = ImVignette.Width : RectDest.Height = ImVignette.Height
        GrPlanche.DrawImage(ImVignette, RectDest, 0, 0, ImVignette.Width, ImVignette.Height, GraphicsUnit.Pixel, ImAttr)
        GrPlanche.Dispose()

    End Sub

    ''' <summary>
    ''' Builds the A–Z key strip. ImGrid tiles are repeated across 26 key slots of 1.5 key widths
    ''' each, and each letter gets ImToucheOn or ImToucheOff according to TouchesOutlook(i).Enabled,
    ''' which must be set beforehand, with the letter centred on the key. The rectangle of each key
    ''' is recorded in TouchesOutlook.
    ''' </summary>
    Public Function CreationGridOutlook(ByVal LaForme As Form) As Image
        Dim LBoucle, PosX As Integer
        Dim GrGrid As Graphics
        ' This local shadows the module ImGrid, which is reached as ModDessin.ImGrid for the tile.
        Dim ImGrid As Bitmap
        Dim LaPolice As New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        Dim CouleurNoir As New SolidBrush(Color.Black)
        Dim Lettre As String
        Dim PosY As Integer

        ' Each slot is one key plus half a key. With 39-pixel keys that is 58.5 pixels, and 26
        ' slots give 1521.
        Dim TailleImGridX As Integer = (ImToucheOn.Width + (ImToucheOn.Width / 2)) * 26
        'Création du Gridreau
        ImGrid = New Bitmap(TailleImGridX, ModDessin.ImGrid.Height)
        GrGrid = Graphics.FromImage(ImGrid)

        'Construction du Gridreau
        For LBoucle = 0 To TailleImGridX Step ModDessin.ImGrid.Width
            'Tampage du Gridreau
            GrGrid.DrawImage(ModDessin.ImGrid, LBoucle, 0)
        Next

        For LBoucle = 0 To 25 'Boucle sur les 26 Lettres de l'alphabet
            ' Keys start 7 pixels in, and slot L begins at 7 + L×58.5 with 39-pixel keys, so B
            ' lands at 65.5, stored as 66.
            PosX = 7 + (LBoucle * (ImToucheOn.Width + (ImToucheOn.Width / 2)))
            PosY = ModDessin.ImGrid.Height / 2 - ImToucheOn.Height / 2
            ' Y gets PosGridY added, matching a strip placed at that height, while X is stored
            ' relative to the strip's left edge. Height and Width come from ImToucheOff.
            TouchesOutlook(LBoucle).X = PosX : TouchesOutlook(LBoucle).Y = PosY + PosGridY : TouchesOutlook(LBoucle).Height = ImToucheOff.Height : TouchesOutlook(LBoucle).Width = ImToucheOff.Width
            If TouchesOutlook(LBoucle).Enabled Then
                'Tampage de la Touche
                GrGrid.DrawImage(ImToucheOn, PosX, PosY)
            Else
                'Tampage de la Touche
                GrGrid.DrawImage(ImToucheOff, PosX, PosY)
            End If
            ' Chr(Asc("A") + L) gives A for 0 through Z for 25.
            Lettre = Chr(Asc("A") + LBoucle)
            Dim sz As SizeF = GrGrid.MeasureString(Lettre, LaPolice)
            ' PosX and PosY are reused to centre the letter's measured size on the key.
            PosX = PosX + (ImToucheOn.Width / 2) - (sz.Width / 2)
            PosY = PosY + (ImToucheOn.Height / 2) - (sz.Height / 2)
            GrGrid.DrawString(Lettre, LaPolice, CouleurNoir, PosX, PosY)
        Next
        GrGrid.Dispose()
        CreationGridOutlook = ImGrid
    End Function


    ''' <summary>
    ''' Draws a contact card on a copy of ImRouge and reports in Hauteur how many pixels from the
    ''' top were used. A contact found locally by IdOutlook with a non-empty NomAffiche gets its
    ''' photo tile. Any other contact gets stacked label strips: the top strip, then first name,
    ''' last name and company when each is non-empty, then the bottom strip.
    ''' </summary>
    Public Function FicheOutlook(ByVal LeContact As ContactOutlook, ByRef Hauteur As Integer) As Image
        Dim TailleSup As Integer = 0
        Dim ImVignette As Bitmap
        Dim grImage As Graphics
        Dim ImRes As Bitmap = New Bitmap(ImRouge)
        grImage = Graphics.FromImage(ImRes)
        Dim ValContact As New ValContact
        ValContact = RetrouveContactByOutlook(LeContact.IdOutlook)

        If ValContact.NomAffiche <> "" Then
            ImVignette = CreationVignette(ValContact.NomAffiche, ValContact.Photo)
            grImage.DrawImage(ImVignette, CInt((ImRouge.Width - (ImVignette.Width)) / 2), 0)
        Else
            'Etiquette Haut
            ImVignette = CreationEtiquetteSpecial("", ImEtiquetteHaut)
            grImage.DrawImage(ImVignette, 0, TailleSup) 'sX, sY
            ' TailleSup tracks where the next strip goes.
            TailleSup = TailleSup + ImVignette.Height

            If LeContact.FirstName <> "" Then
                ImVignette = CreationEtiquetteSpecial(LeContact.FirstName, ImEtiquetteMilieu)
                grImage.DrawImage(ImVignette, 0, TailleSup) 'sX, sY
                TailleSup = TailleSup + ImVignette.Height
            End If
            If LeContact.LastName <> "" Then
                ImVignette = CreationEtiquetteSpecial(LeContact.LastName, ImEtiquetteMilieu)
                grImage.DrawImage(ImVignette, 0, TailleSup) 'sX, sY
                TailleSup = TailleSup + ImVignette.Height
            End If

            If LeContact.CompanyName <> "" Then
                ImVignette = CreationEtiquetteSpecial(LeContact.CompanyName, ImEtiquetteMilieu)
                grImage.DrawImage(ImVignette, 0, TailleSup) 'sX, sY
                TailleSup = TailleSup + ImVignette.Height
            End If
            'Etiquette Bas
            ImVignette = CreationEtiquetteSpecial("", ImEtiquetteBas)
            grImage.DrawImage(ImVignette, 0, TailleSup) 'sX, sY
        End If
        ' Hauteur is the last strip's top plus its height. For a card with only a first and last
        ' name, using 3-pixel end strips and 11-pixel middle ones, that is 3+11+11+3 = 28. For a
        ' contact found locally TailleSup stays 0, so Hauteur is the tile height.
        Hauteur = TailleSup + ImVignette.Height
        grImage.Dispose()
        FicheOutlook = ImRes
    End Function

    ''' <summary>
    ''' Rebuilds PapierOutlook as a screen-wide, PosGridY-tall bitmap covered with ImPapier copies.
    ''' The loops run up to the size inclusive, so the last copies are clipped at the edges rather
    ''' than leaving a gap.
    ''' </summary>
    Public Sub GenerePapierOutlook()
        Dim GrPapier As Graphics
        Dim LBoucle, HBoucle As Integer
        Dim ImAttr As ImageAttributes
        Dim PosCaseSupp As Integer
        ImAttr = New ImageAttributes
        ImAttr.SetColorKey(Color.Red, Color.Red)
        PosCaseSupp = PosGridY - (ImagesHauteur * ImRouge.Height)
        PosCaseSupp = ((PosCaseSupp) / ImagesHauteur) + 1

        Dim TailleY As Integer = PosGridY
        Dim TailleX As Integer = Screen.PrimaryScreen.WorkingArea.Width

        PapierOutlook = New Bitmap(TailleX, TailleY)
        GrPapier = Graphics.FromImage(PapierOutlook)

        'Construction du papier
        For LBoucle = 0 To PapierOutlook.Width Step ImPapier.Width
            For HBoucle = 0 To PapierOutlook.Height Step ImPapier.Height
                'Tampage du papier à la fois sur la zone "caller" et de chaque côté
                GrPapier.DrawImage(ImPapier, LBoucle, HBoucle)
            Next
        Next
        GrPapier.Dispose()

    End Sub


    ''' <summary>
    ''' Returns a call button: a copy of Photo with the icon for TexteAff centred on it and the
    ''' icon's pure red keyed out. "Sortir" and "Annuler" share ImSortir. A TexteAff that is not in
    ''' the list leaves ImBouton as Nothing, and reading its Width then throws.
    ''' </summary>
    Public Function CreationToucheAppel(ByVal TexteAff As String, ByVal Photo As Bitmap) As Image
        'Renvoie le Backgroung relief avec le signe Appel adapté au type de téléphone, le numéro de téléphone affiché
        Dim ImFond As Bitmap
        Dim ImBouton As Bitmap
        Dim GrFond As Graphics
        Dim RectDest As Rectangle
        Dim ImAttr As ImageAttributes

        'Positionner l'image de fond 'Appel' sur l'image Rouge
        ImFond = New Bitmap(Photo)
        GrFond = Graphics.FromImage(ImFond)

        ImAttr = New ImageAttributes

        RectDest.X = 0
        RectDest.Y = 0
        RectDest.Width = Photo.Width
        RectDest.Height = Photo.Height
        ' Photo is drawn over its own copy at full size, so the background is Photo unchanged.
        GrFond.DrawImage(Photo, RectDest, 0, 0, Photo.Width, Photo.Height, GraphicsUnit.Pixel, ImAttr)

        Select Case TexteAff
            Case "Assistant"
                ImBouton = ImAssistant
            Case "Work"
                ImBouton = ImBureau1
            Case "Work 2"
                ImBouton = ImBureau2
            Case "Home"
                ImBouton = ImMaison1
            Case "Home 2"
                ImBouton = ImMaison2
            Case "Mobile"
                ImBouton = ImMobile
            Case "Sortir"
                ImBouton = ImSortir
            Case "Car"
                ImBouton = ImVoiture1
            Case "Radio Tel"
                ImBouton = ImVoiture2
            Case "Ok"
                ImBouton = ImOk
            Case "Supprimer"
                ImBouton = ImCroixRouge
            Case "Annuler"
                ImBouton = ImSortir
        End Select

        ImAttr = New ImageAttributes
        'transparence de l'image
        ImAttr.SetColorKey(Color.Red, Color.Red)

        ' The icon is centred: a 100x100 icon on a 120x180 background lands at (10, 40).
        RectDest.X = (Photo.Width - ImBouton.Width) / 2
        RectDest.Y = (Photo.Height - ImBouton.Height) / 2
        RectDest.Width = ImBouton.Width
        RectDest.Height = ImBouton.Height
        GrFond.DrawImage(ImBouton, RectDest, 0, 0, ImBouton.Width, ImBouton.Height, GraphicsUnit.Pixel, ImAttr)

        GrFond.Dispose()
        CreationToucheAppel = ImFond
    End Function

    Public Structure CalaisType
        Dim Droite As Single
        Dim Gauche As Single
        Dim Haut As Single
        Dim Bas As Single
    End Structure

    ''' <summary>
    ''' One entry holds position, size, colours, two fonts and FnType. TouchesContacts stores these.
    ''' As the hit rectangle of a tile or key it uses X, Y, Height, Width and Enabled; Id holds
    ''' IdOutlook, or -1 for the address book tile.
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
        Dim Height, Width As Integer
        Dim Enabled As Boolean
        Dim Id As Long
    End Structure

End Module
