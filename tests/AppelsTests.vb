Imports System.Text

''' <summary>
''' The last calls screen and the dial route.
''' </summary>
Public Class AppelsTests

    ''' <summary>
    ''' Builds a log of Nombre calls, cycling through the three rows of wAppels by wI Mod 3; call wI
    ''' starts at minute wI and ends 30 seconds later. For example, 12 calls give Dupont at 0, 3, 6
    ''' and 9, the unnamed 0700000000 at 1, 4, 7 and 10, and Inconnu at 2, 5, 8 and 11. A Nombre
    ''' above 60 would write a minute that is not a valid time.
    ''' </summary>
    Private Function Journal(ByVal Nombre As Integer) As String
        Dim wJournal As New StringBuilder("<CallLog>")
        Dim wAppels(,) As String = {{"Dupont, Jean", "06.12.34.56.78", "2"}, {"", "0700000000", "1"}, {"Inconnu", "0699999999", "1"}}
        For wI As Integer = 0 To Nombre - 1
            wJournal.AppendFormat("<Call><Name>{0}</Name><Number>{1}</Number><StartTime>2026-12-15T10:{3:00}:00</StartTime>" &
                "<EndTime>2026-12-15T10:{3:00}:30</EndTime><CallType>{2}</CallType></Call>", wAppels(wI Mod 3, 0), wAppels(wI Mod 3, 1), wAppels(wI Mod 3, 2), wI)
        Next
        Return wJournal.Append("</CallLog>").ToString()
    End Function

    ''' <summary>
    ''' Contact Oid 1 in ContactsXml is Dupont, Jean, so the log's Dupont calls have a favourite to
    ''' link to.
    ''' </summary>
    Private Function Ouvrir(ByVal Nombre As Integer) As FrmLastCall
        NouveauDossier(Journal(Nombre))
        ModPeCaller.DebutAppli()
        ModData.AjouterContact(New ModOutlook.ValContact("Jean", "*", 1, 0))
        Dim wEcran As New FrmLastCall
        Montrer(wEcran)
        wEcran.Refresh()
        Return wEcran
    End Function

    <Fact>
    Public Sub LesDerniersAppelsMontrentNbLastCallBandesQuiDefilentEtAppellent()
        Using wEcran As FrmLastCall = Ouvrir(12)
            Dim wBandes() As ModLastCall.ValContactLastCall = ModLastCall.ContactLastCall.Take(10).ToArray()
            ' Twelve calls are logged, but band 10 is empty: ten is the default NbLastCall, and a
            ' fresh folder has no Config.xml.
            Assert.Equal(0, ModLastCall.ContactLastCall(10).Height)
            ' The bands stack every 60 pixels from the top, so band n spans y 60n to 60n+59.
            Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) i * 60), wBandes.Select(Function(b) b.Y))
            ' Band 0 is call 0, Dupont's. It carries his Oid although the log writes his number
            ' with dots and the contact writes it with spaces.
            Assert.Equal(1L, wBandes(0).IdOutlook)
            Assert.Equal("0700000000", wBandes(1).Num)
            ' The mobile icon of a contact's band; none on an unknown caller's.
            Dim wPapier As Bitmap = Champ(wEcran, "PapierLastCall")
            ' Pixel (60, 50) lies in band 0 (Dupont). Pixel (60, 170) lies in band 2, which is
            ' Inconnu, a caller with no contact.
            Assert.Equal(ModDessin.ImMobile.GetPixel(0, 0), wPapier.GetPixel(60, 50))
            Assert.NotEqual(ModDessin.ImMobile.GetPixel(0, 0), wPapier.GetPixel(60, 170))

            ' With PhoneEdition set, the dial takes the phone route rather than the GSM modem
            ' route that the last test follows.
            ModConfig.LaConfig.PhoneEdition = True
            ' A drag released over a band scrolls and does not dial.
            Glisser(wEcran, 30, 250, 30, 150)
            Assert.Equal(-100, Champ(wEcran, "PosPapier"))
            ' phone.dll can't be had: the dial is followed as far as Phone.MakeCall.
            Dim wErreur As Exception = Assert.ThrowsAny(Of Exception)(Sub() Taper(wEcran, 30, 150))
            Assert.Contains("ModPeCaller.TelephonePublic", wErreur.StackTrace)
            Assert.Contains("PECaller.Phone.MakeCall", wErreur.StackTrace)
        End Using
    End Sub

    <Fact>
    Public Sub UnNumeroQuiNEstPasAuContactNeMontreAucuneIcone()
        ' The name matches Dupont's favourite, but 0111111111 is none of contact 1's numbers.
        NouveauDossier("<CallLog><Call><Name>Dupont, Jean</Name><Number>0111111111</Number><StartTime>2026-12-15T10:00:00</StartTime>" &
            "<EndTime>2026-12-15T10:00:30</EndTime><CallType>1</CallType></Call></CallLog>")
        ModPeCaller.DebutAppli()
        ModData.AjouterContact(New ModOutlook.ValContact("Jean", "*", 1, 0))
        Dim wPapier As Bitmap = ModLastCall.CreationImageLast()
        Assert.Equal(1L, ModLastCall.ContactLastCall(0).IdOutlook)
        Assert.NotEqual(ModDessin.ImMobile.GetPixel(0, 0), wPapier.GetPixel(60, 50))
    End Sub

    <Fact>
    Public Sub UnJournalVideNeMontreAucuneBande()
        NouveauDossier(Journal(0))
        ModPeCaller.DebutAppli()
        ' An empty log still gives a picture as tall as the screen's working area.
        Assert.Equal(Screen.PrimaryScreen.WorkingArea.Height, ModLastCall.CreationImageLast().Height)
        Assert.Equal(0, ModLastCall.ContactLastCall(0).Height)
    End Sub

    <Fact>
    Public Sub SansTelephoneLAppelPasseParLeModemGSM()
        NouveauDossier()
        ModPeCaller.DebutAppli()
        ModConfig.LaConfig.PhoneEdition = False
        ModConfig.LaConfig.PortCom = "COM9:"
        Dim wMessage As String = Nothing
        ' The message box is the only modal step. The exception caught comes from the action
        ' itself, which Repondre lets through unwrapped, not from a failed step.
        Dim wErreur As Exception = Assert.ThrowsAny(Of Exception)(
            Sub() Repondre(Sub() ModPeCaller.TelephonePublic("06 12"),
                Sub(wBoite)
                    wMessage = Champ(wBoite, "msgbox_text")
                    Presser(wBoite, "OK")
                End Sub))
        Assert.Equal("Port de Com COM9: est inaccessible !", wMessage)
        ' coredll can't be had: after its message the route is followed as far as the LED.
        Assert.Contains("ModSerial2.AppelNum", wErreur.StackTrace)
        Assert.Contains("coredll", wErreur.Message)
    End Sub
End Class
