' Shows the sheet of recent calls built by ModLastCall, lets the user drag it vertically with the
' left button, and dials the entry that is tapped. The sheet and its ContactLastCall hit table are
' built on the first paint. After that, paints and drags only redraw the sheet at the PosPapier
' offset.
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class FrmLastCall
    ''' <summary>
    ''' Created in the constructor and used by ReDraw from both Paint and MouseMove, so drawing goes
    ''' straight to the form instead of through the paint event's graphics.
    ''' </summary>
    Private wGraphics As Graphics
    Private Charger As Boolean
    Private PosPapier As Integer
    Private PosPapierPrec As Integer
    Private PosAppui As Integer
    Dim PapierLastCall As Bitmap
    Public Sub New()
        MyBase.New()
        wGraphics = Me.CreateGraphics
        InitializeComponent()
    End Sub
    Private Sub FrmLastCall_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ReDraw()
    End Sub
    Private Sub ReDraw()
        If Charger = False Then
            PapierLastCall = ModLastCall.CreationImageLast
            Charger = True
        End If
        If Charger Then
            If PosPapier > 0 Then
                PosPapier = 0
            End If
            ' Keeps PosPapier between -(sheet height - work area height) and 0. For example, a 900
            ' px sheet on a 600 px work area scrolls from 0 to -300. The sheet is never shorter
            ' than the work area, so this bound is never above 0.
            If PosPapier < -(PapierLastCall.Height - Screen.PrimaryScreen.WorkingArea.Height) Then
                PosPapier = -((PapierLastCall.Height) - Screen.PrimaryScreen.WorkingArea.Height)
            End If
            wGraphics.DrawImage(PapierLastCall, 0, PosPapier)
        End If
    End Sub
    Private Sub FrmLastCall_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If Charger Then
            If e.Button = MouseButtons.Left Then
                ' Dragging from Y 100 to Y 110 adds 10 to the offset, so the sheet moves down with
                ' the pointer.
                PosPapier -= PosPapierPrec - e.Y
                PosPapierPrec = e.Y
                ReDraw()
            End If
        End If
    End Sub
    Private Sub FrmLastCall_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If Charger Then
            If e.Button = MouseButtons.Left Then
                PosPapierPrec = e.Y
                PosAppui = e.Y
            End If
        End If
    End Sub
    Private Sub FrmLastCall_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' A release away from the press point ends a drag, not a tap.
        If e.Y <> PosAppui Then Exit Sub
        For ig As Integer = 0 To ModLastCall.ContactLastCall.GetUpperBound(0)
            ' Subtracting the negative offset maps the tap into sheet coordinates. With PosPapier
            ' -120, a tap at Y 30 hits sheet Y 150, inside the third 60 px banner. The comparisons
            ' are strict, so a tap exactly on a border matches nothing, and the spare last entry,
            ' which has zero size, never matches.
            If e.Y - PosPapier > ModLastCall.ContactLastCall(ig).Y And e.Y - PosPapier < ModLastCall.ContactLastCall(ig).Y + ModLastCall.ContactLastCall(ig).Height Then
                If e.X > ModLastCall.ContactLastCall(ig).X And e.X < ModLastCall.ContactLastCall(ig).X + ModLastCall.ContactLastCall(ig).Width Then
                    Call Telephone(ModLastCall.ContactLastCall(ig).Num)
                End If
            End If
        Next
    End Sub

    Public Sub Telephone(ByVal LeNum As String)
        If LeNum = "" Then Exit Sub
        TelephonePublic(LeNum)
        Me.Close()
    End Sub

End Class
