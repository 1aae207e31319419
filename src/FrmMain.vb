''' <summary>
''' Draws PlancheContact at the top and GridContact at PosGridY, both at x = PosGrid. A left-button
''' drag below PosGridY moves PosGrid by the pointer's horizontal travel, and ReDraw keeps it
''' between 0 and screen width minus PlancheContact's width. Load sets Charger before Init so Init
''' builds both bitmaps; a resize reruns Init only when SE() returns something other than
''' Orientation. A left release at or above PosGridY hit-tests TouchesContacts at e.X - PosGrid and
''' stops at the first hit: Id -1 opens FrmOutlook, any other opens FrmAppel modally, and if
''' ContactChanger is then True both bitmaps are rebuilt.
''' </summary>
Public Class FrmMain

    Private wGraphics As Graphics = CreateGraphics()
    Private PosGrid As Integer
    Private PosGridPrec As Integer
    Private Charger As Boolean
    Private Orientation As Integer

    Shared Sub Main()
        System.Windows.Forms.Application.Run(New FrmMain)
    End Sub

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        'Ajoutez une initialisation quelconque après l'appel InitializeComponent()
    End Sub

    Private Sub FrmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DebutAppli()
        Charger = True
        Init()
        AfficheVersion(wGraphics, Me)
    End Sub

    Private Sub Init()

        SE()
        If Charger Then
            PosGridY = Screen.PrimaryScreen.WorkingArea.Height - ImGrid.Height
            GenerePlancheContact()
            GridContact = CreationGridContact(Me)
            DoEvents()
            ReDraw()
        End If
    End Sub

    Private Sub FrmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        ' A Graphics covers the form only as large as it was when taken: take it again.
        wGraphics.Dispose()
        wGraphics = CreateGraphics()
        If Orientation <> SE() Then
            Orientation = SE()
            Init()
        End If

    End Sub

    Private Sub FrmMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Y > PosGridY Then
            If e.Button = Windows.Forms.MouseButtons.Left Then PosGridPrec = e.X
        End If
    End Sub

    Private Sub FrmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Y > PosGridY Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                PosGrid -= PosGridPrec - e.X
                PosGridPrec = e.X
                ReDraw()
            End If
        End If
    End Sub

    Private Sub FrmMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        Dim wCompte As Integer
        Dim wForm As FrmAppel

        If e.Button = Windows.Forms.MouseButtons.Left Then

            If e.Y > PosGridY Then
                PosGridPrec = e.X
            Else
                For wCompte = 0 To TouchesContacts.GetUpperBound(0)
                    If e.Y > TouchesContacts(wCompte).Y And e.Y < TouchesContacts(wCompte).Y + TouchesContacts(wCompte).Height = True Then
                        If e.X - PosGrid > TouchesContacts(wCompte).X And e.X - PosGrid < TouchesContacts(wCompte).X + TouchesContacts(wCompte).Width = True Then
                            ContactChanger = False
                            AppelEnCours = TouchesContacts(wCompte).Id
                            If AppelEnCours = -1 Then
                                AppelOutlook()
                                Exit For
                            Else

                                AffichageToucheEfface = True
                                wForm = New FrmAppel
                                wForm.ShowDialog()
                                wForm.Dispose()
                                If ContactChanger Then
                                    GenerePlancheContact()
                                    GridContact = CreationGridContact(Me)
                                    ReDraw()
                                End If
                                AffichageToucheEfface = False
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub FrmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ReDraw()
    End Sub

    Private Sub ReDraw()

        If PosGrid > 0 Then PosGrid = 0
        If PosGrid < -(PlancheContact.Width - Screen.PrimaryScreen.WorkingArea.Width) Then PosGrid = -(PlancheContact.Width - Screen.PrimaryScreen.WorkingArea.Width)
        wGraphics.DrawImage(PlancheContact, PosGrid, 0)
        wGraphics.DrawImage(GridContact, PosGrid, PosGridY)
    End Sub

    Private Sub AppelOutlook()

        Dim wFrmOutlook As FrmOutlook

        ContactChanger = False
        wFrmOutlook = New FrmOutlook
        wFrmOutlook.ShowDialog()
        wFrmOutlook.Dispose()
        If ContactChanger Then
            GenerePlancheContact()
            GridContact = CreationGridContact(Me)
            ReDraw()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        FinAppli()
    End Sub
End Class
