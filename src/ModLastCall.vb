' Renders the recent calls as one tall bitmap and records where each entry lands, so a tap can be
' mapped back to a number. CreationImageLast reads at most LaConfig.NbLastCall call-log entries
' and matches named ones to contact records. It asks VignetteCallLog for one banner per entry and
' stacks the banners top to bottom. As it goes, it fills ContactLastCall with each banner's number
' and rectangle, which FrmLastCall reads for hit testing.
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Graphics
Imports System.Drawing.Bitmap
Imports PhonePlus

Module ModLastCall


    Public LeLog As New PhonePlus.Phone.CallLog



    ''' <summary>
    ''' Loaded once from embedded resources and shared by every banner, which is why VignetteCallLog
    ''' draws these images but never disposes them.
    ''' </summary>
    Dim ImEntree As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("PECaller.ImEntree.gif"))
    Dim ImSortie As New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("PECaller.ImSortie.gif"))

    Dim HauteurBandeau As Integer = 60
    Public ContactLastCall(1) As ValContactLastCall

    Structure ValContactLastCall
        Dim Num As String
        Dim Photo As String
        Dim IdOutlook As Long
        Dim X As Integer
        Dim Y As Integer
        Dim Width As Integer
        Dim Height As Integer

        Public Sub New(ByVal Num As String, ByVal Photo As String, ByVal IdOutlook As Long, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.Num = Num
            Me.Photo = Photo
            Me.IdOutlook = IdOutlook
            Me.X = X
            Me.Y = Y
            Me.Width = Width
            Me.Height = Height
        End Sub
    End Structure

    Public Function CreationImageLast() As Image
        Dim I As Long
        Dim L As Integer = LeLog.Count
        ' With 25 log entries and NbLastCall 10, L is 10.
        If L > LaConfig.NbLastCall Then L = LaConfig.NbLastCall
        ' ReDim with L gives indexes 0 to L; the loop below fills 0 to L - 1.
        ReDim ContactLastCall(L)
        Dim ImageType As Bitmap
        Dim Gr As Graphics
        Dim LeCont As ModOutlook.ValContact
        Dim ContLog As ModOutlook.ContactOutlook

        Dim ImLastCall As Bitmap
        Dim ImVignette As Bitmap
        Dim W As Integer = Screen.PrimaryScreen.WorkingArea.Width
        Dim H As Integer = L * HauteurBandeau
        ' Ten entries give 600 px. The work area height is the floor, which keeps the form's
        ' scroll limit at or below zero.
        If H < Screen.PrimaryScreen.WorkingArea.Height Then H = Screen.PrimaryScreen.WorkingArea.Height

        ImLastCall = New Bitmap(W, H)
        Gr = Graphics.FromImage(ImLastCall)

        ' The steps include W and H, so the last tile in each direction can run past the edge and
        ' be clipped, leaving no uncovered strip.
        For X As Integer = 0 To W Step ImPapier.Width
            For Y As Integer = 0 To H Step ImPapier.Height
                Gr.DrawImage(ImPapier, X, Y)
            Next Y
        Next X

        Dim PosX As Integer = 0
        Dim PosY As Integer = 0
        Dim Trouv As Boolean

        For I = 0 To L - 1
            Trouv = False

            ' Named entries are looked up as Outlook contacts. A match gets a photo, and a
            ' number-type icon when the number is one of the contact's; anything else shows the
            ' log text without an icon.
            If Not LeLog(I).Name = "" Then
                ContLog = RetrouveContactOutlookByFileName(LeLog(I).Name)

                If Not ContLog.FileAs = "" Then
                    LeCont = RetrouveContactByOutlook(ContLog.IdOutlook)

                    ContactLastCall(I).Photo = LeCont.Photo
                    ContactLastCall(I).IdOutlook = ContLog.IdOutlook
                    Dim StrNum As String = FiltreNum(LeLog(I).Number)

                    ' The first match in this order wins, so a number saved as both mobile and
                    ' business gets the mobile icon. Both sides go through FiltreNum before
                    ' comparing.
                    If StrNum = FiltreNum(ContLog.MobileTelephoneNumber) Then
                        ImageType = ImMobile
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.AssistantTelephoneNumber) Then
                        ImageType = ImAssistant
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.BusinessTelephoneNumber) Then
                        ImageType = ImBureau1
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.Business2TelephoneNumber) Then
                        ImageType = ImBureau2
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.HomeTelephoneNumber) Then
                        ImageType = ImMaison1
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.Home2TelephoneNumber) Then
                        ImageType = ImMaison2
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.CarTelephoneNumber) Then
                        ImageType = ImVoiture1
                        Trouv = True
                    ElseIf StrNum = FiltreNum(ContLog.RadioTelephoneNumber) Then
                        ImageType = ImVoiture2
                        Trouv = True
                    End If

                    If Not LeCont.NomAffiche = "" Then
                        ' ImageType can keep a value from an earlier entry, but VignetteCallLog
                        ' draws it only when the last argument is True, and Trouv is True only
                        ' after a match in this entry.
                        ImVignette = VignetteCallLog(LeCont.Photo, LeCont.NomAffiche, LeLog(I).Number, LeLog(I).StartTime, LeLog(I).EndTime, LeLog(I).CallType, ImageType, Trouv)
                    Else
                        ImVignette = VignetteCallLog("", LeLog(I).Name, LeLog(I).Number, LeLog(I).StartTime, LeLog(I).EndTime, LeLog(I).CallType, ImageType, Trouv)
                    End If
                Else
                    ImVignette = VignetteCallLog("", LeLog(I).Name, LeLog(I).Number, LeLog(I).StartTime, LeLog(I).EndTime, LeLog(I).CallType, ImageType, False)
                End If

            Else
                ' With no name, the number is passed as the name too, so VignetteCallLog sees the
                ' two as equal and prints the number alone, in bold.
                ImVignette = VignetteCallLog("", LeLog(I).Number, LeLog(I).Number, LeLog(I).StartTime, LeLog(I).EndTime, LeLog(I).CallType, ImageType, False)
            End If
            ContactLastCall(I).Num = LeLog(I).Number
            ContactLastCall(I).X = PosX
            ContactLastCall(I).Y = PosY
            ' Each banner is HauteurBandeau rows tall. Width is also HauteurBandeau, so only the
            ' square photo area at the left of a banner responds to a tap.
            ContactLastCall(I).Height = ImVignette.Height
            ContactLastCall(I).Width = HauteurBandeau

            DrawImageT(Gr, ImVignette, PosX, PosY, 1)
            PosY += ImVignette.Height
            ' The banner's pixels are already copied onto the sheet, so the banner can be released
            ' here, while the sheet itself is returned to the caller.
            ImVignette.Dispose()
        Next I
        Gr.Dispose()
        Return ImLastCall
    End Function

    ''' <summary>
    ''' Draws one screen-wide banner, HauteurBandeau high, with a photo square on the left, a
    ''' call-direction badge, an optional number-type badge, and up to three text lines. Out = 2
    ''' selects the outgoing badge, and any other value shows the incoming one.
    ''' </summary>
    Public Function VignetteCallLog(ByVal Image As String, ByVal Nom As String, ByVal Tel As String, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Out As Integer, ByVal PhotoType As Bitmap, ByVal TypeCom As Boolean) As Image
        Dim TextFont As New Font("Microsoft Sans Serif", 10, FontStyle.Regular)
        Dim TextFont2 As New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        Dim LigneTitre As String
        Dim TextBrush As New SolidBrush(Color.Black)
        Dim BrushDeco As New SolidBrush(Color.Red)
        Dim Gr As Graphics
        Dim ImOut As Bitmap

        Dim ImLastCall As Bitmap
        Dim H As Integer = HauteurBandeau
        Dim W As Integer = Screen.PrimaryScreen.WorkingArea.Width
        ImLastCall = New Bitmap(W, H)
        Gr = Graphics.FromImage(ImLastCall)
        ' The fill is inset by one pixel, leaving a one-pixel border unpainted.
        Gr.FillRectangle(BrushDeco, New Rectangle(1, 1, ImLastCall.Width - 2, ImLastCall.Height - 2))

        Dim ImCont As Bitmap
        ImCont = RetailleImage(Image, ImLastCall.Height - 4, Color.Black)

        ' Centers the resized photo in the left square. A photo 56 px wide in a 60 px banner lands
        ' at X 2.
        Dim PosX As Integer = ((ImLastCall.Height / 2) - (ImCont.Width / 2))
        Dim PosY As Integer = ((ImLastCall.Height / 2) - (ImCont.Height / 2))
        Gr.DrawImage(ImCont, PosX, PosY)

        If Out = 2 Then
            ImOut = ImSortie
        Else
            ImOut = ImEntree
        End If
        ' The direction badge straddles the photo's right edge, half on each side. The type badge
        ' sits a third inside that edge, near the bottom, drawn at 1.5.
        DrawImageT(Gr, ImOut, (PosX + ImCont.Width) - ImOut.Width / 2, PosY, 1)

        If TypeCom Then
            DrawImageT(Gr, PhotoType, (PosX + ImCont.Width) - PhotoType.Width / 3, PosY + ImCont.Height - PhotoType.Height / 1.5 - 3, 1.5)
        End If

        Dim SizeStr As SizeF

        ' Text starts 10 px right of the square photo column, at X 70 for a 60 px banner.
        PosX = ImLastCall.Height + 10
        PosY = 2

        If Not Nom = Tel And Not Nom = "" Then
            SizeStr = Gr.MeasureString(Nom, TextFont2)
            Gr.DrawString(Nom, TextFont2, TextBrush, PosX, PosY)
        End If

        If Tel = "" Then Tel = "??????????"
        ' When no name line was drawn, SizeStr is still zero, so the number is drawn at Y 4
        ' instead of below a name.
        PosY = PosY + SizeStr.Height + 2
        ' After a name, the number is drawn in regular weight; alone, it is drawn in bold as the
        ' only identifying line.
        If Not Nom = Tel And Not Nom = "" Then
            If Tel = "" Then Tel = "??????????"
            SizeStr = Gr.MeasureString(Tel, TextFont)
            Gr.DrawString(Tel, TextFont, TextBrush, PosX, PosY)
        Else
            If Tel = "" Then Tel = "??????????"
            SizeStr = Gr.MeasureString(Tel, TextFont2)
            Gr.DrawString(Tel, TextFont2, TextBrush, PosX, PosY)
        End If

        Dim Delais As System.TimeSpan
        Delais = EndTime - StartTime
        ' Duration makes the span positive whatever the order of the two times, and a zero span
        ' hides the line. For example, 95 seconds is shown as D:00:01:35.
        Delais = Delais.Duration
        If Delais.TotalSeconds > 0 Then
            LigneTitre = "D:" & Format(Delais.Hours, "00") & ":" & Format(Delais.Minutes, "00") & ":" & Format(Delais.Seconds, "00")

            ' The duration follows the number on the same line, 5 px after it. PosX is then reset
            ' so the start time lines up with the text column.
            PosX = PosX + SizeStr.Width + 5
            SizeStr = Gr.MeasureString(LigneTitre, TextFont)
            Gr.DrawString(LigneTitre, TextFont, TextBrush, PosX, PosY)

            PosX = ImLastCall.Height + 10
        End If

        PosY = PosY + SizeStr.Height + 2
        ' The start time is converted to text implicitly and drawn on the next line.
        SizeStr = Gr.MeasureString(StartTime, TextFont)
        Gr.DrawString(StartTime, TextFont, TextBrush, PosX, PosY)
        ' ImOut and PhotoType are shared bitmaps held elsewhere, so only the objects created here
        ' are disposed.
        ImCont.Dispose() : TextFont.Dispose() : TextFont2.Dispose() : TextBrush.Dispose() : BrushDeco.Dispose()
        Gr.Dispose()
        Return ImLastCall

    End Function



End Module
