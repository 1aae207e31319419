Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Holds the settings for the whole program; they live in Config.xml beside User.xml.
''' </summary>
Module ModConfig

    Public Structure ValConfig
        Dim PhoneEdition As Boolean
        Dim PECallerIDActive As Boolean
        Dim PortCom As String
        Dim Timeout As Integer
        Dim Vitesse As Integer
        Dim NbLastCall As Integer
    End Structure

    Public LaConfig As ValConfig

    ''' <summary>
    ''' Without Config.xml the defaults apply: the device's own phone when it has one, else the
    ''' GSM modem on COM1: at Comm's own timeout and speed.
    ''' </summary>
    Public Sub ChargerConfig()

        Dim wFichier As String

        wFichier = AppPath & "\Config.xml"
        If File.Exists(wFichier) Then
            Dim wData As New System.Data.DataSet("PECaller")
            wData.ReadXml(wFichier)
            With wData.Tables("Config").Rows(0)
                LaConfig.PhoneEdition = .Item("PhoneEdition")
                LaConfig.PECallerIDActive = .Item("PECallerIDActive")
                LaConfig.PortCom = .Item("PortCom")
                LaConfig.Timeout = .Item("Timeout")
                LaConfig.Vitesse = .Item("Vitesse")
                LaConfig.NbLastCall = .Item("NbLastCall")
            End With
        Else
            LaConfig.PhoneEdition = IsPhoneEdition()
            LaConfig.PECallerIDActive = False
            LaConfig.PortCom = "COM1:"
            LaConfig.Timeout = 100
            LaConfig.Vitesse = 14400
            LaConfig.NbLastCall = 10
        End If
    End Sub

    Public Sub ModifConfig()

        Dim wData As New System.Data.DataSet("PECaller")

        With wData.Tables.Add("Config")
            .Columns.Add("PhoneEdition", GetType(Boolean))
            .Columns.Add("PECallerIDActive", GetType(Boolean))
            .Columns.Add("PortCom", GetType(String))
            .Columns.Add("Timeout", GetType(Integer))
            .Columns.Add("Vitesse", GetType(Integer))
            .Columns.Add("NbLastCall", GetType(Integer))
            .Rows.Add(LaConfig.PhoneEdition, LaConfig.PECallerIDActive, LaConfig.PortCom, LaConfig.Timeout, LaConfig.Vitesse, LaConfig.NbLastCall)
        End With
        wData.WriteXml(AppPath & "\Config.xml", XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' A device with a phone has the registry key System\State\Phone.
    ''' </summary>
    Public Function IsPhoneEdition() As Boolean

        Dim wCle As Microsoft.Win32.RegistryKey

        wCle = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\State\Phone")
        If wCle Is Nothing Then Return False
        wCle.Close()
        Return True
    End Function
End Module
