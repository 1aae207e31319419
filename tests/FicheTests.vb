Imports System.IO

''' <summary>
''' The call card and the editor.
''' </summary>
Public Class FicheTests

    Private Function OuvrirFiche() As FrmAppel
        NouveauDossier()
        ModData.ChargerData()
        ModData.AjouterContact(New ModOutlook.ValContact("Dupont, Jean", "*", 1, 0))
        ' AppelEnCours is set before the card is built, so the card shows contact 1, Dupont, whose
        ' mobile and work numbers are lit.
        ModPeCaller.AppelEnCours = 1
        Dim wFiche As New FrmAppel
        Montrer(wFiche)
        Return wFiche
    End Function

    <Fact>
    Public Sub UneToucheAlumeeAppelleLeNumeroEtUneToucheGriseRienDuTout()
        Using wFiche As FrmAppel = OuvrirFiche()
            ' This tap is on a grey key: the card stays open and nothing is thrown.
            Taper(wFiche, 180, 30)
            Assert.True(wFiche.Visible)
            ' phone.dll can't be had: the dial is followed as far as Phone.MakeCall.
            Dim wErreur As Exception = Assert.ThrowsAny(Of Exception)(Sub() Taper(wFiche, 110, 30))
            Assert.Contains("PECaller.Phone.MakeCall", wErreur.StackTrace)
            Assert.Contains("FrmAppel.Telephone", wErreur.StackTrace)
        End Using
    End Sub

    <Fact>
    Public Sub LEditeurEnregistreLeNomEtLaPhotoQueLaFicheMontre()
        Using wFiche As FrmAppel = OuvrirFiche()
            Dim wPhoto As String = Path.Combine(ModPeCaller.AppPath, "photo.jpg")
            Using wImage As New Bitmap(30, 40)
                wImage.Save(wPhoto, Imaging.ImageFormat.Jpeg)
            End Using
            ' Tapping (30, 40) on the card opens the editor. Inside the editor step, the tap at
            ' (48, 40) opens the file dialog, which is the next modal screen and is handed to
            ' Choisir. Only once the dialog closes does the tap below TextAffiche save.
            Repondre(Sub() Taper(wFiche, 30, 40),
                Sub(wEditeur)
                    DirectCast(wEditeur, FrmEditPhoto).TextAffiche.Text = "Jean D"
                    Taper(wEditeur, 48, 40)
                    Taper(wEditeur, 48, DirectCast(wEditeur, FrmEditPhoto).TextAffiche.Bottom + 10)
                End Sub,
                Sub(wDialogue) Choisir(wDialogue, wPhoto))
            Dim wMontre As ModOutlook.ValContact = Champ(wFiche, "ContactEnCours")
            Assert.Equal("Jean D", wMontre.NomAffiche)
            Assert.Equal(wPhoto, wMontre.Photo)
        End Using
        ' Reloading from the folder shows that the new name was written to file, not only held by
        ' the open card.
        ModData.ChargerData()
        Assert.Equal("Jean D", ModData.RetrouveContactByOutlook(1).NomAffiche)
    End Sub
End Class
