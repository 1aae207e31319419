' Browses PocketOutlook contacts one initial letter at a time and opens a chosen one in FrmAppel.
' Below PosGridY sits the letter grid GridOutlook, and above it PapierOutlook, a page of contact
' cards. Each scrolls sideways on its own through PosGrid and PosContact, which ReDraw keeps in
' range. Letters and cards act only on the second tap in a row on the same item. A letter runs
' FiltreContacts, which queries the contacts and draws the new page and its tap areas; the new
' page then slides in beside the old one.
Imports PocketOutlook
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Public Class FrmOutlook

    Inherits System.Windows.Forms.Form

    Private wGraphics As Graphics = CreateGraphics()
    ''' <summary>
    ''' Drawing offsets of GridOutlook and PapierOutlook, changed by dragging and kept in range by
    ''' ReDraw, with the last pointer X of each drag.
    ''' </summary>
    Private PosGrid, PosGridPrec As Integer
    Private PosContact, PosContactPrec As Integer
    ''' <summary>
    ''' TouchePrec is the letter shown and TouchePrec2 the letter tapped last. 26 is the slot after
    ''' letters 0 to 25 in TouchesOutlook(26), so at first no letter matches.
    ''' </summary>
    Private TouchePrec As Integer = 26
    Private TouchePrec2 As Integer = 26
    ''' <summary>
    ''' Counts taps in a row on TouchePrec2. Only the step to 1 switches the page, so more taps on
    ''' the shown letter do nothing until another letter is tapped.
    ''' </summary>
    Private ToucheCompte As Integer
    ''' <summary>
    ''' Same double-tap state for contact cards. ToucheOutlookCompte is set to -1 after a call, so
    ''' the same card then needs two more taps.
    ''' </summary>
    Private ToucheOutlookPrec As Integer = 26
    Private ToucheOutlookPrec2 As Integer = 26
    Private ToucheOutlookCompte As Integer
    Private LettreDebutEnCours As String
    Private LettreFinEnCours As String
    ''' <summary>
    ''' Tap areas of the cards, in page coordinates. FiltreContacts redims it to the contact count
    ''' and fills it from index 1.
    ''' </summary>
    Private TouchesContactsOutlook(1) As Touches
    Private Trouve As Long
    Private Charger As Boolean
    Private Orientation As Integer

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()
    End Sub

    Private Sub FrmOutlook_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Charger = True
        Init()
    End Sub

    ''' <summary>
    ''' Charger is False until Load, so before then Init only calls SE(). Afterwards it rebuilds the
    ''' letter grid, PhotoInconnu and the starting page.
    ''' </summary>
    Private Sub Init()

        SE()
        If Charger Then

            ReDim TouchesOutlook(26)
            ToucheCompte = 0
            PosGridY = Screen.PrimaryScreen.WorkingArea.Height - ImGrid.Height
            GridOutlook = CreationGridOutlook(Me)
            PhotoInconnu = RetailleImage("*", ImRouge.Height - ImagesHauteur * ImEtiquette.Height)
            GenerePapierOutlook()
        End If
    End Sub

    Private Sub FrmOutlook_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        ' A Graphics covers the form only as large as it was when taken: take it again.
        wGraphics.Dispose()
        wGraphics = CreateGraphics()
        If Orientation <> SE() Then
            Orientation = SE()
            Init()
        End If
    End Sub

    Private Sub FrmOutlook_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ReDraw()
    End Sub

    ''' <summary>
    ''' Each offset stays between screen width minus bitmap width and 0: a 600-pixel GridOutlook on
    ''' a 240-pixel screen moves between -360 and 0. The lower limit is applied last, so a bitmap
    ''' narrower than the screen is drawn right-aligned.
    ''' </summary>
    Private Sub ReDraw()

        If PosGrid > 0 Then PosGrid = 0
        If PosGrid < -(GridOutlook.Width - Screen.PrimaryScreen.WorkingArea.Width) Then PosGrid = -(GridOutlook.Width - Screen.PrimaryScreen.WorkingArea.Width)
        wGraphics.DrawImage(GridOutlook, PosGrid, PosGridY)

        If PosContact > 0 Then PosContact = 0
        If PosContact < -(PapierOutlook.Width - Screen.PrimaryScreen.WorkingArea.Width) Then PosContact = -(PapierOutlook.Width - Screen.PrimaryScreen.WorkingArea.Width)
        wGraphics.DrawImage(PapierOutlook, PosContact, 0)
    End Sub

    Private Sub FrmOutlook_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If e.Y > PosGridY Then
                PosGridPrec = e.X
            Else
                PosContactPrec = e.X
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each move shifts the chosen strip by the X travel since the last event: PosGridPrec 100 and
    ''' e.X 80 lower PosGrid by 20, moving the grid left.
    ''' </summary>
    Private Sub FrmOutlook_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If e.Y > PosGridY Then
                PosGrid -= PosGridPrec - e.X
                PosGridPrec = e.X
                ReDraw()
            Else
                PosContact -= PosContactPrec - e.X
                PosContactPrec = e.X
                ReDraw()
            End If
        End If
    End Sub

    Private Sub FrmOutlook_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        Dim wCompte As Integer
        Dim wImageTemp, wPapierTemp As Bitmap
        Dim wGraphicTemp As Graphics
        Dim wPos As Integer
        Dim wPosX As Integer
        Dim wForm As FrmAppel

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If e.Y > PosGridY Then
                PosGridPrec = e.X
                ' Hit-tests letter keys 0 to 25 in grid coordinates by undoing the scroll offset;
                ' the first hit ends the loop.
                For wCompte = 0 To 25
                    If e.Y > TouchesOutlook(wCompte).Y And e.Y < TouchesOutlook(wCompte).Y + TouchesOutlook(wCompte).Height = True Then
                        If e.X - PosGrid > TouchesOutlook(wCompte).X And e.X - PosGrid < TouchesOutlook(wCompte).X + TouchesOutlook(wCompte).Width = True Then
                            ' Tapping C (index 2) once stores 2 in TouchePrec2 with the count at
                            ' 0. Tapping it again brings the count to 1 and shows the C page.
                            If wCompte = TouchePrec2 Then
                                ToucheCompte += 1
                                If ToucheCompte = 1 Then
                                    TouchesOutlook(TouchePrec).Enabled = False
                                    TouchesOutlook(wCompte).Enabled = True
                                    ' Keeps the shown page, since FiltreContacts replaces
                                    ' PapierOutlook with a new bitmap; the old one is disposed
                                    ' after the slide.
                                    wImageTemp = PapierOutlook
                                    ' Index to letter range: 2 gives "C" and "D". 25 gives "Z" and
                                    ' the next character, but FiltreContacts adds no upper bound
                                    ' when the start is not below "Z".
                                    FiltreContacts(Chr(65 + wCompte), Chr(66 + wCompte))
                                    GridOutlook = CreationGridOutlook(Me)
                                    wPapierTemp = New Bitmap(PapierOutlook.Width + wImageTemp.Width, PapierOutlook.Height)
                                    wGraphicTemp = Graphics.FromImage(wPapierTemp)
                                    wPos = 5
                                    ' A later letter puts the old page on the left and slides left
                                    ' in steps of 5 until the new page reaches 0: PosContact -100
                                    ' and a 480-pixel old page give x = -100, -105 ... -480. An
                                    ' earlier letter puts the new page on the left, starts where
                                    ' the old page sits at PosContact, and slides right to 0.
                                    If TouchePrec < wCompte Then
                                        wGraphicTemp.DrawImage(wImageTemp, 0, 0)
                                        wGraphicTemp.DrawImage(PapierOutlook, wImageTemp.Width, 0)
                                        For wPosX = PosContact To -wImageTemp.Width Step -wPos
                                            wGraphics.DrawImage(wPapierTemp, wPosX, 0)
                                        Next
                                    Else
                                        wGraphicTemp.DrawImage(PapierOutlook, 0, 0)
                                        wGraphicTemp.DrawImage(wImageTemp, PapierOutlook.Width, 0)
                                        For wPosX = -wPapierTemp.Width + PosContact + wImageTemp.Width To 0 Step wPos
                                            wGraphics.DrawImage(wPapierTemp, wPosX, 0)
                                        Next
                                    End If
                                    wGraphicTemp.Dispose()
                                    wPapierTemp.Dispose()
                                    wImageTemp.Dispose()
                                    ' The new page starts at its left edge. ReDraw then draws the
                                    ' end state, which the steps of 5 may stop short of.
                                    PosContact = 0
                                    PosContactPrec = 0
                                    TouchePrec = wCompte
                                    TouchePrec2 = wCompte
                                    ReDraw()
                                End If
                            Else
                                TouchePrec2 = wCompte
                                ToucheCompte = 0
                            End If
                            Exit For
                        End If
                    End If
                Next
            Else

                ' Cards are hit-tested in page coordinates, e.X - PosContact, and the first hit
                ' ends the loop.
                PosContactPrec = e.X
                For wCompte = 0 To TouchesContactsOutlook.GetUpperBound(0)
                    If e.Y > TouchesContactsOutlook(wCompte).Y And e.Y < TouchesContactsOutlook(wCompte).Y + TouchesContactsOutlook(wCompte).Height = True Then
                        If e.X - PosContact > TouchesContactsOutlook(wCompte).X And e.X - PosContact < TouchesContactsOutlook(wCompte).X + TouchesContactsOutlook(wCompte).Width = True Then
                            ' A second tap in a row on the same card opens FrmAppel for its Id,
                            ' the contact's Oid, passed through AppelEnCours.
                            If wCompte = ToucheOutlookPrec2 Then
                                ToucheOutlookCompte += 1
                                If ToucheOutlookCompte = 1 Then
                                    ToucheOutlookCompte = -1
                                    AppelEnCours = TouchesContactsOutlook(wCompte).Id
                                    wForm = New FrmAppel
                                    wForm.ShowDialog()
                                    wForm.Dispose()
                                    ' A changed contact reruns the filter of the shown letters,
                                    ' which rebuilds PapierOutlook and the tap areas before
                                    ' ReDraw.
                                    If ContactChanger Then FiltreContacts(LettreDebutEnCours, LettreFinEnCours)
                                    ReDraw()
                                    Exit For
                                End If
                            Else
                                ToucheOutlookPrec2 = wCompte
                                ToucheOutlookCompte = 0
                            End If
                            Exit For
                        End If
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces PapierOutlook with a page of cards for the contacts whose FileAs lies in the letter
    ''' range and that have at least one of eight phone numbers, and rebuilds TouchesContactsOutlook
    ''' to match. Cards fill columns of ImagesHauteur, top to bottom, then left to right.
    ''' </summary>
    Private Sub FiltreContacts(ByVal LettreDebut As String, ByVal LettreFin As String)

        Dim wFiltre As String
        Dim wCompte As Long
        Dim wOutlookApp As PocketOutlook.Application
        Dim wContact As PocketOutlook.Contact
        Dim wValContact As ContactOutlook
        Dim wFicheContact As Bitmap
        Dim wGraphic As Graphics
        Dim wPosY As Integer
        Dim wPosCaseSupp As Integer
        Dim wImageAttributes As ImageAttributes
        Dim wRecDestination As Rectangle
        Dim wHauteurPlanche As Integer
        Dim wLargeurPlanche As Integer
        Dim wPosX As Integer
        Dim wPosY2 As Integer
        Dim wResteDivision As Integer
        Dim wHauteur As Integer

        LettreDebutEnCours = LettreDebut
        LettreFinEnCours = LettreFin

        wOutlookApp = New PocketOutlook.Application
        Curseur(True)

        Dim wcollection As PocketOutlook.ItemCollection

        ' For "C" and "D" the filter reads [FileAs] >= "C" AND [FileAs] <= "D" AND (
        ' [MobileTelephoneNumber] <> "" OR ... ). A start not below "Z" gets no upper bound.
        wFiltre = "[FileAs] >= " & ControlChars.Quote & LettreDebut & ControlChars.Quote
        If LettreDebut < "Z" Then wFiltre &= " AND [FileAs] <= " & ControlChars.Quote & LettreFin & ControlChars.Quote
        wFiltre &= " AND ( [MobileTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [HomeTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [Home2TelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [CarTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [RadioTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [BusinessTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [Business2TelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= " OR [AssistantTelephoneNumber] <> " & ControlChars.Quote & ControlChars.Quote
        wFiltre &= ")"

        wOutlookApp.Logon()
        DoEvents()
        wcollection = wOutlookApp.GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items.Restrict(wFiltre)
        DoEvents()
        Trouve = wcollection.Count
        ' Indices 0 to Trouve; the loop below fills 1 to Trouve, matching the 1-based Item index
        ' of the collection.
        ReDim TouchesContactsOutlook(Trouve)
        wImageAttributes = New ImageAttributes
        ' Pure red in a card becomes transparent, so the tiled background shows through it.
        wImageAttributes.SetColorKey(Color.Red, Color.Red)


        ' Vertical gap: the height left after ImagesHauteur cards, divided by ImagesHauteur, plus
        ' 1, rounded. PosGridY 200 and 3 cards 50 high give (200 - 150) / 3 + 1 = 17.67, stored as
        ' 18.
        wPosCaseSupp = (PosGridY - (ImagesHauteur * ImRouge.Height)) / ImagesHauteur + 1
        wHauteurPlanche = PosGridY
        wResteDivision = IIf(Trouve Mod ImagesHauteur > 0, 1, 0)
        ' Columns are Trouve / ImagesHauteur rounded up, each a gap plus a card wide, plus a
        ' closing gap: 7 contacts, 3 per column, 60-pixel cards and gap 18 give 3 * 78 + 18 = 252.
        wLargeurPlanche = ((wPosCaseSupp + ImRouge.Width) * (Int(Trouve / ImagesHauteur) + wResteDivision) + wPosCaseSupp)
        If wLargeurPlanche < Screen.PrimaryScreen.WorkingArea.Width Then wLargeurPlanche = Screen.PrimaryScreen.WorkingArea.Width
        PapierOutlook = New Bitmap(wLargeurPlanche, wHauteurPlanche)
        wGraphic = Graphics.FromImage(PapierOutlook)

        For wPosX = 0 To PapierOutlook.Width Step ImPapier.Width
            For wPosY2 = 0 To PapierOutlook.Height Step ImPapier.Height
                wGraphic.DrawImage(ImPapier, wPosX, wPosY2)
            Next
        Next

        wPosX = wPosCaseSupp
        wPosY = 1
        For wCompte = 1 To wcollection.Count

            wContact = wcollection.Item(wCompte)
            With wValContact
                .FileAs = wContact.FileAs
                .FirstName = wContact.FirstName
                .LastName = wContact.LastName
                .CompanyName = wContact.CompanyName
                .MobileTelephoneNumber = wContact.MobileTelephoneNumber
                .HomeTelephoneNumber = wContact.HomeTelephoneNumber
                .Home2TelephoneNumber = wContact.Home2TelephoneNumber
                .CarTelephoneNumber = wContact.CarTelephoneNumber
                .RadioTelephoneNumber = wContact.RadioTelephoneNumber
                .BusinessTelephoneNumber = wContact.BusinessTelephoneNumber
                .Business2TelephoneNumber = wContact.Business2TelephoneNumber
                .AssistantTelephoneNumber = wContact.AssistantTelephoneNumber
                .IdOutlook = wContact.Oid
            End With
            wFicheContact = FicheOutlook(wValContact, wHauteur)
            TouchesContactsOutlook(wCompte).X = wPosX
            TouchesContactsOutlook(wCompte).Y = wPosY
            TouchesContactsOutlook(wCompte).Width = wFicheContact.Width
            ' The tap area uses the height FicheOutlook returns in wHauteur, not the bitmap height.
            TouchesContactsOutlook(wCompte).Height = wHauteur
            TouchesContactsOutlook(wCompte).Id = wValContact.IdOutlook
            wRecDestination.X = wPosX
            wRecDestination.Y = wPosY
            wRecDestination.Width = wFicheContact.Width
            wRecDestination.Height = wFicheContact.Height
            wGraphic.DrawImage(wFicheContact, wRecDestination, 0, 0, wFicheContact.Width, wFicheContact.Height, GraphicsUnit.Pixel, wImageAttributes)
            ' A column holds exactly ImagesHauteur cards: with height 50 and gap 18 the slots are
            ' 1, 69 and 137, then 205 exceeds 3 * 68 = 204 and the next column starts.
            wPosY += (ImRouge.Height + wPosCaseSupp)
            If wPosY > ((ImagesHauteur * ImRouge.Height) + (ImagesHauteur * wPosCaseSupp)) Then
                wPosY = 1
                wPosX += (ImRouge.Width + wPosCaseSupp)
            End If
        Next

        wOutlookApp.Logoff()
        DoEvents()
        Curseur(False)
        wGraphic.Dispose()
    End Sub
End Class
