' Holds application-wide state and small helpers: tile layout values, the screen orientation rule,
' phone number filtering, dialing, the notification LED, and startup and exit. SE sets
' ImagesHauteur from the screen shape before the drawing routines read it, and
' GenerePlancheContact resizes TouchesContacts.
Imports System.IO
Imports System.Reflection
Imports System.Drawing

Module ModPeCaller
    Public AppelEnCours As Integer

    ''' <summary>
    ''' GenerePlancheContact resizes this to one entry per contact plus a last entry for the
    ''' Contacts tile.
    ''' </summary>
    Public TouchesContacts(1) As Touches

    Public ContactChanger As Boolean
    Public AppPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
    ''' <summary>
    ''' The number of tiles per column on the contact sheet; SE overwrites it.
    ''' </summary>
    Public ImagesHauteur As Integer = 2

    Public LaVersion As String = "V 2.0.1"

    Public AffichageToucheEfface As Boolean

    Public CheminImage As String

    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets the cursor and then pumps messages, so the change appears before the caller's blocking
    ''' work starts.
    ''' </summary>
    Public Sub Curseur(ByVal Marche As Boolean)
        If Marche Then
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Else
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End If
        DoEvents()
    End Sub

    ' Enleve les caractéres foireux d'un numéro de téléphone
    Public Function FiltreNum(ByVal LeNum As String) As String
        ' Keeps only digits and '+', so "+33 (0)1-23" becomes "+330123". An input containing none
        ' of them returns Nothing, which VB compares as equal to an empty string.
        Dim RetourNum As String
        Dim NumBge As String
        Dim I As Integer

        For I = 1 To Len(LeNum)
            NumBge = Mid$(LeNum, I, 1)
            Select Case NumBge
                Case ("0"), ("1"), ("2"), ("3"), ("4"), ("5"), ("6"), ("7"), ("8"), ("9"), ("+")
                    RetourNum = RetourNum & NumBge
            End Select
        Next I

        Return RetourNum
    End Function

    Public Function SE() As Integer
        Dim LargScreen As Integer

        LargScreen = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        ' Landscape screens, wider than tall, get 2 tile rows; portrait and square screens get 3.
        ' The value is stored in ImagesHauteur as well as returned.
        If LargScreen > Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height Then
            ImagesHauteur = 2
        Else
            ImagesHauteur = 3
        End If
        Return ImagesHauteur
    End Function

    Public Function CentrerForm(ByVal LaForme As Windows.Forms.Form) As Point
        ' For example, a 240x294 working area starting at Y 26 and a 200x100 form give X 20 and Y
        ' 26+147-50 = 123.
        CentrerForm.X = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2 - (LaForme.Width / 2)
        CentrerForm.Y = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Y + _
          (Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height / 2) - (LaForme.Height / 2)
    End Function

    Public Sub DebutAppli()
        ' Data is loaded before the configuration.
        ChargerData()
        ChargerConfig()
    End Sub

    ''' <summary>
    ''' Dials by the configured route: the device's phone on a Phone Edition, otherwise the GSM
    ''' modem on LaConfig.PortCom.
    ''' </summary>
    Public Sub TelephonePublic(ByVal LeNum As String)
        If LaConfig.PhoneEdition Then
            Phone.MakeCall(FiltreNum(LeNum))
        Else
            AppelNum(LeNum)
        End If
    End Sub

    ''' <summary>
    ''' Field order and Integer sizes form the layout passed by reference to NLedSetDevice, so
    ''' neither may change.
    ''' </summary>
    Private Structure NLED_SETTINGS_INFO
        Dim LedNum As Integer
        Dim OffOnBlink As Integer
        Dim TotalCycleTime As Integer
        Dim OnTime As Integer
        Dim OffTime As Integer
        Dim MetaCycleOn As Integer
        Dim MetaCycleOff As Integer
    End Structure

    Private Declare Function NLedSetDevice Lib "coredll.dll" (ByVal nDeviceId As Integer, ByRef pInput As NLED_SETTINGS_INFO) As Boolean

    ''' <summary>
    ''' Sets the notification LED: 0 off, 1 on, 2 blinking.
    ''' </summary>
    Public Sub GestionLed(ByVal Etat As Integer)
        Dim wLed As NLED_SETTINGS_INFO
        ' Only OffOnBlink is set. LedNum stays 0, so the first LED is addressed, and the timing
        ' fields stay 0.
        wLed.OffOnBlink = Etat
        ' 2 is NLED_SETTINGS_INFO_ID.
        NLedSetDevice(2, wLed)
    End Sub

    ' On ferme notre application
    Public Sub FinAppli()
        System.Windows.Forms.Application.Exit()
    End Sub
End Module
