Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The settings screen, on ports laid in the registry as a device has them.
''' </summary>
Public Class ReglagesTests
    Implements IDisposable

    ''' <summary>
    ''' Lays out five ports under Drivers\Active, each with a Name and a Key pointing to a driver
    ''' key that may hold its FriendlyName; the expected port list depends on exactly these entries.
    ''' </summary>
    Public Sub New()
        Port("01", "COM3:", "Drivers\BuiltIn\Serial3", "Serial Cable")
        Port("02", "COM5:", "Drivers\USB\Serial", "Serial on USB")
        ' The modem's driver key gets no FriendlyName of its own; "Hayes Modem" sits one level
        ' down under Unimodem, and the list test expects "COM7: Hayes Modem" to come from there.
        Port("03", "COM7:", "Drivers\BuiltIn\Modem", Nothing)
        Registry.LocalMachine.CreateSubKey("Drivers\BuiltIn\Modem\Unimodem").SetValue("FriendlyName", "Hayes Modem")
        ' The expected list keeps BTC1 but drops COM5 and KBD1, so not every active entry becomes
        ' a choice.
        Port("04", "BTC1:", "Drivers\BuiltIn\BT", "Bluetooth Serial")
        Port("05", "KBD1:", "Drivers\BuiltIn\Kbd", "Keyboard")
    End Sub

    ''' <summary>
    ''' A Nothing NomCourant still creates the driver key, only without a FriendlyName value.
    ''' </summary>
    Private Sub Port(ByVal Cle As String, ByVal Nom As String, ByVal Pilote As String, ByVal NomCourant As String)
        Using wCle As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active\" & Cle)
            wCle.SetValue("Name", Nom)
            wCle.SetValue("Key", Pilote)
        End Using
        Using wCle As RegistryKey = Registry.LocalMachine.CreateSubKey(Pilote)
            If NomCourant IsNot Nothing Then wCle.SetValue("FriendlyName", NomCourant)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Drivers", False)
        Registry.LocalMachine.DeleteSubKeyTree("System", False)
    End Sub

    <Fact>
    Public Sub LesPortsSontListesEtLeChoixReluAuDemarrageSuivant()
        NouveauDossier()
        ModPeCaller.DebutAppli()
        Using wReglages As New FrmConfig
            Montrer(wReglages)
            ' The items come back sorted by text, not in registry order 01 to 05.
            Assert.Equal({"BTC1: Bluetooth Serial", "COM3: Serial Cable", "COM7: Hayes Modem"}, wReglages.ComboPort.Items.Cast(Of String)())
            Assert.False(wReglages.PhoneEdition.Enabled)
            Assert.True(wReglages.PPCGSM.Checked)
            Assert.False(wReglages.ActivePECallerID.Enabled)
            wReglages.ComboPort.SelectedIndex = 1
            wReglages.Close()
        End Using
        ModConfig.LaConfig = Nothing
        ModPeCaller.DebutAppli()
        Assert.Equal("COM3:", ModConfig.LaConfig.PortCom)
        Using wReglages As New FrmConfig
            Montrer(wReglages)
            Assert.Equal(1, wReglages.ComboPort.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub UnTelephoneEtPECallerIDOffrentLaCaseDIdentification()
        ' A phone state key plus PECallerID.exe in the folder turn on PhoneEdition, which then
        ' disables the port list.
        Registry.LocalMachine.CreateSubKey("System\State\Phone").Close()
        File.WriteAllText(Path.Combine(NouveauDossier(), "PECallerID.exe"), "")
        ModConfig.ChargerConfig()
        Assert.True(ModConfig.LaConfig.PhoneEdition)
        Using wReglages As New FrmConfig
            Montrer(wReglages)
            Assert.True(wReglages.PhoneEdition.Enabled And wReglages.PhoneEdition.Checked)
            Assert.True(wReglages.ActivePECallerID.Enabled)
            Assert.False(wReglages.ComboPort.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SansPortLesReglagesSOuvrentEtGardentLePortEnregistre()
        ' With no ports at all, the form must still open with an empty list and leave the default
        ' "COM1:" untouched.
        Registry.LocalMachine.DeleteSubKeyTree("Drivers", False)
        NouveauDossier()
        ModPeCaller.DebutAppli()
        Using wReglages As New FrmConfig
            Montrer(wReglages)
            Assert.True(wReglages.Visible)
            Assert.Equal(0, wReglages.ComboPort.Items.Count)
            wReglages.Close()
        End Using
        Assert.Equal("COM1:", ModConfig.LaConfig.PortCom)
    End Sub

    <Fact>
    Public Sub SansFichierLaConfigurationPrendSesValeursParDefaut()
        NouveauDossier()
        ' Clearing first keeps another test's values from passing for the defaults.
        ModConfig.LaConfig = Nothing
        ModConfig.ChargerConfig()
        With ModConfig.LaConfig
            Assert.False(.PhoneEdition)
            Assert.False(.PECallerIDActive)
            Assert.Equal("COM1:", .PortCom)
            Assert.Equal(100, .Timeout)
            Assert.Equal(14400, .Vitesse)
            Assert.Equal(10, .NbLastCall)
        End With
    End Sub
End Class
