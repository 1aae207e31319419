''' <summary>
''' The contacts browser and adding a favourite from it.
''' </summary>
Public Class OutlookTests

    Private Function Cartes(ByVal Navigateur As Form) As ModDessin.Touches()
        ' The first entry of TouchesContactsOutlook is skipped, so the result holds only the
        ' listed contacts' cards.
        Return DirectCast(Champ(Navigateur, "TouchesContactsOutlook"), ModDessin.Touches()).Skip(1).ToArray()
    End Function

    ''' <summary>
    ''' A letter acts only on its second consecutive tap, so every selection here goes through this
    ''' helper.
    ''' </summary>
    Private Sub DeuxTaps(ByVal Forme As Form, ByVal Touche As ModDessin.Touches, Optional ByVal Decalage As Integer = 0)
        TaperTouche(Forme, Touche, Decalage)
        TaperTouche(Forme, Touche, Decalage)
    End Sub

    <Fact>
    Public Sub DeuxTapsSurUneLettreListentSesContactsQuiOntUnNumero()
        NouveauDossier()
        ModData.ChargerData()
        ModData.AjouterContact(New ModOutlook.ValContact("Jean", "*", 1, 0))
        Dim wCartes() As ModDessin.Touches = Nothing
        Using wForme As New FrmMain
            Montrer(wForme)
            ' With one favourite, tile 1 is the Id -1 tile, and tapping it opens the browser.
            Repondre(Sub() TaperTouche(wForme, ModPeCaller.TouchesContacts(1)),
                Sub(wNavigateur)
                    ' Letter 3 lists the contacts whose FileAs starts with D: Dupont (1), Durand
                    ' (3) and Dubois (6). Durand has no number, so only Dupont and Dubois get
                    ' cards.
                    DeuxTaps(wNavigateur, ModDessin.TouchesOutlook(3))
                    wCartes = Cartes(wNavigateur)
                    wNavigateur.Close()
                End Sub)
        End Using
        ' Durand has no number; Dupont is a favourite and shows his tile.
        Assert.Equal({1L, 6L}, wCartes.Select(Function(c) c.Id))
        ' Only the favourite's card, Dupont's, is as tall as ImRouge.
        Assert.Equal(ModDessin.ImRouge.Height, wCartes(0).Height)
        Assert.True(wCartes(1).Height < ModDessin.ImRouge.Height)
    End Sub

    <Fact>
    Public Sub UneLettreAgitAuDeuxiemeTapSeulement()
        NouveauDossier()
        ModData.ChargerData()
        Using wNavigateur As New FrmOutlook
            Montrer(wNavigateur)
            TaperTouche(wNavigateur, ModDessin.TouchesOutlook(3))
            Assert.False(ModDessin.TouchesOutlook(3).Enabled)
            ' Tapping letter 4 in between resets the count, so the next tap on letter 3 is a first
            ' tap again.
            TaperTouche(wNavigateur, ModDessin.TouchesOutlook(4))
            TaperTouche(wNavigateur, ModDessin.TouchesOutlook(3))
            Assert.False(ModDessin.TouchesOutlook(3).Enabled)
            TaperTouche(wNavigateur, ModDessin.TouchesOutlook(3))
            Assert.True(ModDessin.TouchesOutlook(3).Enabled)
            ' Two cards appear, because Durand is left out for having no number.
            Assert.Equal(2, Cartes(wNavigateur).Length)
        End Using
    End Sub

    <Fact>
    Public Sub LaBandeGlisseJusquAZQuiNAPasDeBorneHaute()
        NouveauDossier()
        ModData.ChargerData()
        Using wNavigateur As New FrmOutlook
            Montrer(wNavigateur)
            Dim wY As Integer = ModDessin.PosGridY + 10
            For wFois As Integer = 1 To 3
                ' Three drags of 230 pixels to the left go past the right edge, so PosGrid stops
                ' at minus the board's excess width.
                Glisser(wNavigateur, 230, wY, 0, wY)
            Next
            Dim wDecalage As Integer = Champ(wNavigateur, "PosGrid")
            Assert.Equal(-(ModDessin.GridOutlook.Width - Screen.PrimaryScreen.WorkingArea.Width), wDecalage)
            ' Hit rectangles are in board coordinates, so the scroll offset is added to the tap's
            ' X. Letter 25 lists only Zola (5).
            DeuxTaps(wNavigateur, ModDessin.TouchesOutlook(25), wDecalage)
            Assert.Equal({5L}, Cartes(wNavigateur).Select(Function(c) c.Id))
        End Using
    End Sub

    <Fact>
    Public Sub EnregistrerLEditeurDepuisLeNavigateurAjouteUnFavori()
        NouveauDossier()
        ModData.ChargerData()
        Dim wEfface As Integer = -1
        Using wForme As New FrmMain
            Montrer(wForme)
            ' With no favourites, tile 0 is the Id -1 tile, which opens the browser.
            ' Double-tapping Dubois's card inside the browser step opens the call card, which is
            ' the second modal screen.
            Repondre(Sub() TaperTouche(wForme, ModPeCaller.TouchesContacts(0)),
                Sub(wNavigateur)
                    DeuxTaps(wNavigateur, ModDessin.TouchesOutlook(3))
                    DeuxTaps(wNavigateur, Cartes(wNavigateur)(1))
                    wNavigateur.Close()
                End Sub,
                Sub(wFiche)
                    ' This reads 0 because Dubois is not yet a favourite. Tapping (30, 40) opens
                    ' the editor, whose save adds him; tapping (40, 180) then closes the card.
                    wEfface = DirectCast(Champ(wFiche, "ToucheAppel"), FrmAppel.ValBouton())(10).Width
                    Taper(wFiche, 30, 40)
                    Taper(wFiche, 40, 180)
                End Sub,
                Sub(wEditeur) Taper(wEditeur, 48, DirectCast(wEditeur, FrmEditPhoto).TextAffiche.Bottom + 10))
            Assert.Equal({6L, -1L}, ModPeCaller.TouchesContacts.Select(Function(t) t.Id))
        End Using
        Assert.Equal(0, wEfface)
        ModData.ChargerData()
        ' The saved name is Dubois's FileAs as the contacts store gives it, since the editor's
        ' text was never changed.
        Assert.Equal("Dubois, Anne", ModData.RetrouveContactByOutlook(6).NomAffiche)
    End Sub
End Class
