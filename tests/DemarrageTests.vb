Imports System.IO

''' <summary>
''' The favourites board.
''' </summary>
Public Class DemarrageTests

    <Fact>
    Public Sub DemarrerEcritLesFichiersEtTrieLaPlanche()
        ' The first run in an empty folder must create both User.xml and UserS.xml.
        Dim wDossier As String = NouveauDossier()
        Using wForme As New FrmMain
            Montrer(wForme)
        End Using
        Assert.True(File.Exists(Path.Combine(wDossier, "User.xml")))
        Assert.True(File.Exists(Path.Combine(wDossier, "UserS.xml")))

        ModData.AjouterContact(New ModOutlook.ValContact("Martin, Claire", "*", 2, 0))
        ModData.AjouterContact(New ModOutlook.ValContact("Dupont, Jean", "*", 1, 0))
        Using wForme As New FrmMain
            Montrer(wForme)
        End Using
        ' Dupont comes before Martin even though he was added after her. A tile with Id -1 always
        ' closes the board.
        Assert.Equal({1L, 2L, -1L}, ModPeCaller.TouchesContacts.Select(Function(t) t.Id))

        ' A User.xml whose UserS.xml is gone keeps its favourites.
        File.Delete(Path.Combine(wDossier, "UserS.xml"))
        ModData.ChargerData()
        Assert.Equal("Dupont, Jean", ModData.RetrouveContactByOutlook(1).NomAffiche)
    End Sub

    <Fact>
    Public Sub GlisserLaBandeDefileLaPlancheEntreSesBords()
        NouveauDossier()
        ModData.ChargerData()
        ' Nine favourites, Ids 101 to 109, make the board wider than the working area, so wBord is
        ' positive.
        For wId As Integer = 1 To 9
            ModData.AjouterContact(New ModOutlook.ValContact("Ami " & wId, "*", 100 + wId, 0))
        Next
        Using wForme As New FrmMain
            Montrer(wForme)
            Dim wBord As Integer = ModDessin.PlancheContact.Width - Screen.PrimaryScreen.WorkingArea.Width
            Assert.True(wBord > 0)
            Dim wY As Integer = ModDessin.PosGridY + 10
            ' A 10-pixel drag left moves PosGrid to -10. The next 200-pixel drag is expected to
            ' stop at -wBord, and the 230-pixel drag right to stop at 0.
            Glisser(wForme, 200, wY, 190, wY)
            Assert.Equal(-10, Champ(wForme, "PosGrid"))
            Glisser(wForme, 200, wY, 0, wY)
            Assert.Equal(-wBord, Champ(wForme, "PosGrid"))
            Glisser(wForme, 0, wY, 230, wY)
            Assert.Equal(0, Champ(wForme, "PosGrid"))
        End Using
    End Sub

    <Fact>
    Public Sub TaperUneVignetteOuvreSaFicheEtLaToucheSortirLaFerme()
        NouveauDossier()
        ModData.ChargerData()
        ModData.AjouterContact(New ModOutlook.ValContact("Dupont, Jean", "*", 1, 0))
        Dim wAllumees() As Boolean = Nothing
        Dim wEfface As Integer
        Using wForme As New FrmMain
            Montrer(wForme)
            ' Repondre returns 1: tapping the tile opens exactly one modal screen, the call card.
            Dim wEtapes As Integer = Repondre(Sub() TaperTouche(wForme, ModPeCaller.TouchesContacts(0)),
                Sub(wFiche)
                    Dim wTouches() As FrmAppel.ValBouton = Champ(wFiche, "ToucheAppel")
                    wAllumees = wTouches.Take(8).Select(Function(t) t.Enabled).ToArray()
                    ' Key 10 is 66 wide when the contact is already a favourite. In OutlookTests
                    ' it is 0 for a contact opened from the browser.
                    wEfface = wTouches(10).Width
                    ' The card must be closed or hidden before the step ends; otherwise Repondre's
                    ' action would never return.
                    Taper(wFiche, 40, 180)
                    Assert.True(wFiche.IsDisposed Or Not wFiche.Visible)
                End Sub)
            Assert.Equal(1, wEtapes)
        End Using
        ' Mobile and work numbers lit; home, car, home 2, radio, assistant and work 2 grey.
        Assert.Equal({True, False, False, False, False, True, False, False}, wAllumees)
        Assert.Equal(66, wEfface)
    End Sub

    <Fact>
    Public Sub EffacerUnFavoriLeRetireDeLaPlancheEtDuFichier()
        NouveauDossier()
        ModData.ChargerData()
        ModData.AjouterContact(New ModOutlook.ValContact("Dupont, Jean", "*", 1, 0))
        ModData.AjouterContact(New ModOutlook.ValContact("Martin, Claire", "*", 2, 0))
        Using wForme As New FrmMain
            Montrer(wForme)
            ' The card is the first modal screen. The tap at (40, 130) opens a question, which is
            ' the second, and Yes on it removes favourite 1.
            Repondre(Sub() TaperTouche(wForme, ModPeCaller.TouchesContacts(0)),
                Sub(wFiche) Taper(wFiche, 40, 130),
                Sub(wQuestion) Presser(wQuestion, "Yes"))
            Assert.Equal({2L, -1L}, ModPeCaller.TouchesContacts.Select(Function(t) t.Id))
        End Using
        ModData.ChargerData()
        ' Appending "" makes the check pass whether the removed contact's NomAffiche comes back as
        ' Nothing or as "".
        Assert.Equal("", ModData.RetrouveContactByOutlook(1).NomAffiche & "")
        Assert.Equal("Martin, Claire", ModData.RetrouveContactByOutlook(2).NomAffiche)
    End Sub

    <Fact>
    Public Sub FermerLaFenetrePrincipaleTermineLeProgramme()
        NouveauDossier()
        Dim wForme As New FrmMain
        Dim wTimer As New Timer With {.Interval = 300}
        ' Application.Run returns only when wForme closes. The timer closes it after 300 ms, and a
        ' form shown by Run is disposed on close.
        AddHandler wTimer.Tick, Sub() wForme.Close()
        wTimer.Start()
        Application.Run(wForme)
        wTimer.Dispose()
        Assert.True(wForme.IsDisposed)
    End Sub
End Class
