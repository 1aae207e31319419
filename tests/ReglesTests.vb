Imports PECaller.Serial

''' <summary>
''' The rules the screens rest on: favourites by id, number filtering and the serial port's settings.
''' </summary>
Public Class ReglesTests

    <Fact>
    Public Sub LesFavorisSontAjoutesModifiesEtEffacesParLeursIds()
        NouveauDossier()
        ModData.ChargerData()
        ModData.AjouterContact(New ModOutlook.ValContact("", "", 7, 0))
        Dim wFavori As ModOutlook.ValContact = ModData.RetrouveContactByOutlook(7)
        Assert.Equal("*", wFavori.NomAffiche)
        Assert.Equal("*", wFavori.Photo)
        ' Added again under the same IdOutlook: the row is modified, not doubled.
        wFavori.NomAffiche = "Sept"
        ModData.AjouterContact(wFavori)
        Assert.Equal(1, ModData.DataPECaller.Tables("Contact").Rows.Count)
        Assert.Equal("Sept", ModData.RetrouveContact(wFavori.IdContact).NomAffiche)
        ' Deleted by IdOutlook, not by IdContact.
        ModData.EffaceContact(wFavori.IdContact)
        Assert.Equal("Sept", ModData.RetrouveContactByOutlook(7).NomAffiche)
        ModData.EffaceContact(7)
        Assert.Equal("", ModData.RetrouveContactByOutlook(7).NomAffiche & "")
    End Sub

    <Fact>
    Public Sub FiltreNumNeGardeQueLesChiffresEtLePlus()
        Assert.Equal("+330123456789", ModPeCaller.FiltreNum("+33 (0)1-23.45 67/89"))
        Assert.Equal("", ModPeCaller.FiltreNum("") & "")
    End Sub

    <Fact>
    Public Sub LePortSerieRefuseLesReglagesInconnus()
        Dim wPort As New Comm()
        wPort.BaudRate = 9600
        Assert.ThrowsAny(Of Exception)(Sub() wPort.BaudRate = 9601)
        Assert.Equal(9600, wPort.BaudRate)
        wPort.Parity = "even"
        Assert.Equal("E", wPort.Parity)
        Assert.ThrowsAny(Of Exception)(Sub() wPort.Parity = "X")
        wPort.DataBits = 7
        Assert.Equal(7, wPort.DataBits)
        Assert.ThrowsAny(Of Exception)(Sub() wPort.DataBits = 9)
        wPort.StopBits = 3
        Assert.Equal(3, wPort.StopBits)
        Assert.ThrowsAny(Of Exception)(Sub() wPort.StopBits = 0)
        ' The constructor never throws: unknown values fall back to N, 8, 1.
        wPort = New Comm("COM2:", 4800, "x", 9, 0)
        Assert.Equal({"N", "8", "1"}, {wPort.Parity, CStr(wPort.DataBits), CStr(wPort.StopBits)})
    End Sub
End Class
