' Backs a settings form with two options, PhoneEdition and PPCGSM, which its handlers keep
' mutually exclusive. PhoneEdition disables the port list and allows the PECallerID option only
' when PECallerID.exe is in AppPath; PPCGSM enables the port list. On load the options are set
' from LaConfig, and the port list is filled from driver entries under HKLM\Drivers\Active whose
' Name contains COM or BTC, with the saved port preselected. PPCGSM's handler writes
' LaConfig.PhoneEdition, and closing the form stores the port and caller ID choice in LaConfig and
' calls ModifConfig.
Option Strict Off
Option Explicit On

Imports Microsoft

Public Class FrmConfig

    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub FrmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When IsPhoneEdition returns False the option cannot be clicked, though the code below
        ' still shows it checked if LaConfig.PhoneEdition is set.
        If Not IsPhoneEdition() Then
            PhoneEdition.Enabled = False
        End If

        ' Each Checked assignment that changes a value raises the CheckedChanged handlers below,
        ' which apply the same states again.
        If LaConfig.PhoneEdition Then
            PhoneEdition.Checked = True
            PPCGSM.Checked = False
            ComboPort.Enabled = False
            ' The caller ID option is offered only when PECallerID.exe sits in AppPath; its tick
            ' comes from LaConfig.PECallerIDActive and is saved back on closing.
            If System.IO.File.Exists(AppPath & "\PECallerID.exe") Then
                ActivePECallerID.Enabled = True
                ActivePECallerID.Checked = LaConfig.PECallerIDActive
            Else
                ActivePECallerID.Enabled = False
                ActivePECallerID.Checked = False
            End If
        Else
            PhoneEdition.Checked = False
            PPCGSM.Checked = True
            ComboPort.Enabled = True
            ActivePECallerID.Checked = False
            ActivePECallerID.Enabled = False
        End If
        RempliPortCom()
    End Sub

    Private Sub RempliPortCom()

        Dim NbSubKey As Short
        Dim KeyNames(30) As String
        Dim CurrentNameKey As String
        Dim PortNames(30) As String
        Dim RegKey As Win32.RegistryKey
        Dim ValeurCle As String
        Dim FriendlyName As String
        Dim i As Short
        Dim j As Short

        Dim PortTrouve As Boolean

        ' With Resume Next, any registry failure below is skipped, such as a
        ' NullReferenceException when OpenSubKey returns Nothing for a missing key.
        On Error Resume Next
        RegKey = Win32.Registry.LocalMachine.OpenSubKey("Drivers\Active")
        ' If Drivers\Active cannot be opened, NbSubKey stays 0, the loop never runs and the list
        ' stays empty.
        NbSubKey = RegKey.SubKeyCount

        ' Both arrays get NbSubKey + 1 slots. PortNames keeps that size, so the unused slots stay
        ' Nothing.
        ReDim KeyNames(NbSubKey)
        ReDim PortNames(NbSubKey)
        ' KeyNames is replaced by the returned array; the loop only reads indexes below NbSubKey.
        KeyNames = RegKey.GetSubKeyNames
        RegKey.Close()

        ' Keys are walked from last to first; the order does not matter because the names are
        ' sorted afterwards.
        For i = NbSubKey - 1 To 0 Step -1
            ' Cleared first, so a driver key that can't be read leaves no name from the one before.
            CurrentNameKey = "" : ValeurCle = "" : FriendlyName = Nothing
            RegKey = Win32.Registry.LocalMachine.OpenSubKey("Drivers\Active\" _
                                        & KeyNames(i))
            Win32.Registry.LocalMachine.GetSubKeyNames()
            CurrentNameKey = CStr(RegKey.GetValue("Name"))
            ValeurCle = CStr(RegKey.GetValue("Key"))
            RegKey.Close()
            ' Names are matched without regard to case. The Key value is a registry path under
            ' HKLM, opened below to find the friendly name.
            If (InStr(UCase(CurrentNameKey), "COM", CompareMethod.Text) > 0 Or InStr(UCase(CurrentNameKey), "BTC", CompareMethod.Text) > 0) Then ' COM1
                If Not ValeurCle = "" Then
                    RegKey = Win32.Registry.LocalMachine.OpenSubKey(ValeurCle)
                    FriendlyName = CStr(RegKey.GetValue("FriendlyName"))
                    RegKey.Close()
                    ' StrComp treats Nothing as an empty string, so this holds when FriendlyName
                    ' is missing or empty; the Unimodem subkey is then tried if the driver key has
                    ' subkeys.
                    If StrComp(FriendlyName, Nothing) = 0 Then
                        RegKey = Win32.Registry.LocalMachine.OpenSubKey _
                                        (ValeurCle)
                        If RegKey.SubKeyCount > 0 Then
                            RegKey.Close()
                            RegKey = Win32.Registry.LocalMachine.OpenSubKey _
                                        (ValeurCle & "\Unimodem")
                            FriendlyName = CStr(RegKey.GetValue("FriendlyName"))
                            RegKey.Close()
                        End If
                    End If
                    If StrComp(FriendlyName, Nothing) = 0 Then
                        FriendlyName = " ?"
                    End If
                    ' Ports whose friendly name contains "SERIAL ON USB" are left out of the list.
                    If InStr(UCase(FriendlyName), "SERIAL ON USB", CompareMethod.Text) = 0 Then
                        j = j + 1
                        ' j starts at 0, so entries fill PortNames(1) to PortNames(j), each being
                        ' the driver name, a space and the friendly name, e.g. "COM3: Modem".
                        PortNames(j) = CurrentNameKey & " " & FriendlyName
                    End If
                End If
            End If
        Next
        On Error GoTo 0

        ' Nothing sorts before any string, so after sorting the j names hold the last j slots,
        ' NbSubKey - j + 1 to NbSubKey, in alphabetical order.
        System.Array.Sort(PortNames)

        For i = 1 To j
            ' E.g. NbSubKey 10 and j 3: i runs 1 to 3 and adds slots 8, 9 and 10.
            ComboPort.Items.Add(PortNames(NbSubKey - j + i))
        Next

        For i = 0 To ComboPort.Items.Count - 1
            ' Items are matched on their first five characters, the same part FrmConfig_Closing
            ' saves, so "COM3: Modem" matches a saved "COM3:".
            If StrComp(Mid(CStr(ComboPort.Items.Item(i)), 1, 5), LaConfig.PortCom) = 0 Then
                ComboPort.SelectedIndex = i
                PortTrouve = True
                Exit For
            End If
        Next i

        ' Without a match the third port is chosen, or the last when there are fewer (none: -1).
        If PortTrouve = False Then
            ComboPort.SelectedIndex = Math.Min(2, ComboPort.Items.Count - 1)
        End If
        ModifConfig()


    End Sub

    ''' <summary>
    ''' Decides by PhoneEdition.Checked, not its own state, so it gives the same result whichever
    ''' option changed. It is the only shown code that writes LaConfig.PhoneEdition; checking
    ''' PhoneEdition unchecks PPCGSM, which raises this handler and stores True.
    ''' </summary>
    Private Sub PPCGSM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PPCGSM.CheckedChanged
        If PhoneEdition.Checked Then
            PhoneEdition.Checked = True
            PPCGSM.Checked = False
            ComboPort.Enabled = False
            LaConfig.PhoneEdition = True
            If System.IO.File.Exists(AppPath & "\PECallerID.exe") Then
                ActivePECallerID.Enabled = True
                ActivePECallerID.Checked = LaConfig.PECallerIDActive
            Else
                ActivePECallerID.Enabled = False
                ActivePECallerID.Checked = False
            End If
        Else
            PhoneEdition.Checked = False
            PPCGSM.Checked = True
            ComboPort.Enabled = True
            LaConfig.PhoneEdition = False
            ActivePECallerID.Enabled = False
            ActivePECallerID.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Sets the same states as the PPCGSM handler but does not write LaConfig; the PPCGSM.Checked
    ''' change made here raises that handler, which stores the choice.
    ''' </summary>
    Private Sub PhoneEdition_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PhoneEdition.CheckedChanged
        If PhoneEdition.Checked Then
            PhoneEdition.Checked = True
            PPCGSM.Checked = False
            ComboPort.Enabled = False
            If System.IO.File.Exists(AppPath & "\PECallerID.exe") Then
                ActivePECallerID.Enabled = True
                ActivePECallerID.Checked = LaConfig.PECallerIDActive
            Else
                ActivePECallerID.Enabled = False
                ActivePECallerID.Checked = False
            End If
        Else
            PhoneEdition.Checked = False
            PPCGSM.Checked = True
            ComboPort.Enabled = True
            ActivePECallerID.Enabled = False
            ActivePECallerID.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Saves the first five characters of the selected item; with no port listed the saved port
    ''' stays.
    ''' </summary>
    Private Sub FrmConfig_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If ComboPort.SelectedIndex > -1 Then LaConfig.PortCom = Mid(ComboPort.Items.Item(ComboPort.SelectedIndex), 1, 5)
        ' When the option is disabled its Checked is False, so False is saved.
        LaConfig.PECallerIDActive = ActivePECallerID.Checked
        ModifConfig()
        Me.Close()
    End Sub

End Class
