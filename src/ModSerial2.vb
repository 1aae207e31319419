' Drives a GSM phone over a serial port with AT commands to place a voice call. AppelNum opens the
' link through ConnectionToGSM, Connection and OpenPort, which send ATZ, then ATI, then AT+CMGF=0.
' It then dials with ATD and closes the port. Every command goes through EcritBuffer, which sends
' it and lets GereBufferIn poll ReponseModem until the reply ends in OK or ERROR or 20 s pass. The
' full reply is left in BufferIn, and PortC, RSBuffer and BufferIn are shared by all exchanges.
Imports PECaller.Serial

Module ModSerial2

    Public PortC As Comm
    Public EnLigne As Boolean
    Public RSBuffer As String   ' Retravaillé dans GereBufferIn
    Public BufferIn As String   ' Dispo après EcritBuffer
    Public ModelGSM As String
    Public AccesSerie As Boolean


    ''' <summary>
    ''' Sets 8 data bits, no parity and one stop bit, with speed and timeout taken from LaConfig.
    ''' Only assigning the port name is inside the Try; whether the port opened is judged by reading
    ''' PortOpen back.
    ''' </summary>
    Private Function OpenPort() As Boolean
        PortC = New Comm()
        With PortC
            .StopBits = 1
            .Parity = "N"
            .DataBits = 8
            .Timeout = LaConfig.Timeout
            .BaudRate = LaConfig.Vitesse
        End With
        Try
            ' A port name longer than five characters keeps only its last five.
            If Len(LaConfig.PortCom) > 5 Then LaConfig.PortCom = Right(LaConfig.PortCom, 5)
            PortC.CommPort = LaConfig.PortCom
        Catch ex As System.Exception
            MsgBox("Port de Com " & Format(LaConfig.PortCom) & " " & "est inaccessible !", MsgBoxStyle.Exclamation)
            Return False
        End Try
        PortC.PortOpen = True
        If PortC.PortOpen = True Then
            Return True
        Else
            MsgBox("Port de Com " & Format(LaConfig.PortCom) & " " & "est déjà ouvert ou non existant !", MsgBoxStyle.Exclamation)
            Return False
        End If
    End Function

    Private Function Connection() As Boolean
        If OpenPort() Then
            EnLigne = True
            RSBuffer = ""
            ' The model is queried only after ATZ answers OK. A failed reset closes the port and
            ' returns False.
            If (EcritBuffer("ATZ" & vbCr)) Then
                DonneModelGSM()
            Else
                DeConnection()
                MsgBox("Connection Impossible", MsgBoxStyle.Critical)
                Return False
            End If

            Connection = True
            GestionLed(2)
        Else
            ' When the port cannot be opened, the function returns its default value, False.
            DeConnection()
        End If
    End Function

    Public Sub DeConnection()
        ' Requires PortC to exist, so OpenPort must have run at least once.
        PortC.PortOpen = False
        GestionLed(0)
        EnLigne = False
    End Sub

    Public Function EcritBuffer(ByVal LaChaine As String) As Boolean

        AccesSerie = True
        RSBuffer = ""
        PortC.Output(LaChaine)
        DoEvents()

        ' True only when the reply ends in OK within the time limit. AccesSerie stays True for the
        ' whole exchange.
        EcritBuffer = GereBufferIn()
        AccesSerie = False

    End Function

    Private Function GereBufferIn() As Boolean
        RSBuffer = ReponseModem()
        Dim Valdelay As Integer = 20000
        Dim StartTime As Long = Environment.TickCount

        ' Only the reply's ending is checked, so an OK followed by more data keeps waiting. The
        ' wait lasts at most 20000 ms, counted modulo 2^32 so that a tick count that wraps still
        ' ends it.
        Do Until Right(RSBuffer, 4) = "OK" & vbCrLf Or
                 Right(RSBuffer, 7) = "ERROR" & vbCrLf Or
                ((Environment.TickCount - StartTime) And &HFFFFFFFFL) > Valdelay

            RSBuffer = RSBuffer & ReponseModem()
            DoEvents()
        Loop

        If Right(RSBuffer, 4) = "OK" & vbCrLf Then
            GereBufferIn = True
        Else
            GereBufferIn = False
        End If
        ' A reply that completes after the 20 s limit still counts as a failure, even when it ends
        ' in OK.
        If ((Environment.TickCount - StartTime) And &HFFFFFFFFL) > Valdelay Then
            GereBufferIn = False
        End If
        ' Copied out before RSBuffer is cleared, so callers such as DonneModelGSM read the reply
        ' from BufferIn.
        BufferIn = RSBuffer
        RSBuffer = ""
    End Function

    Public Function ReponseModem() As String
        Dim Buf As String
        DoEvents()
        Try
            ' Takes whatever is buffered, then keeps reading until a read returns nothing. A read
            ' error shows a message and returns ERROR text, which makes GereBufferIn stop with
            ' False.
            Buf = PortC.Input(0)
            ReponseModem = Buf
        Catch ex As Exception
            MsgBox("GSM sur " & Format(LaConfig.PortCom) & " " & "inaccessible !", MsgBoxStyle.Exclamation)
            ReponseModem = "ERROR" & vbCrLf
            Exit Function
        End Try

        While 1 = 1
            System.Windows.Forms.Application.DoEvents()
            Try
                Buf = PortC.Input(0)
            Catch ex As Exception
                MsgBox("GSM sur " & Format(LaConfig.PortCom) & " " & "inaccessible !", MsgBoxStyle.Exclamation)
                ReponseModem = "ERROR" & vbCrLf
                Exit Function
            End Try
            If Len(Buf) = 0 Then Exit Function
            ReponseModem = ReponseModem & Buf
            If Buf = "" Then Exit Function
        End While


    End Function

    Private Sub DonneModelGSM()

        ' Without an OK reply, the model name falls back to GSM.
        If Not EcritBuffer("ATI" & vbCr) Then
            ModelGSM = "GSM"
            Exit Sub
        End If

        Dim FinLigne As Integer
        Dim FinBuf As Integer
        Dim TexteAfficher As String
        Dim Rep As String
        Dim I As Integer

        ' Skips the echoed command up to its first CR and takes the text before OK. For example,
        ' "ATI" & vbCr & vbCrLf & " M1 " & vbCrLf & vbCrLf & "OK" & vbCrLf gives " M1 " once the
        ' line breaks are removed, then "M1" after spaces are trimmed at both ends.
        FinLigne = InStr(BufferIn, vbCr, CompareMethod.Text) + 1

        FinBuf = InStr(FinLigne, BufferIn, "OK" & vbCrLf, CompareMethod.Text)
        ModelGSM = Mid(BufferIn, FinLigne, FinBuf - FinLigne)

        For I = 1 To Len(ModelGSM)
            Rep = Mid(ModelGSM, I, 1)
            If Not Rep = vbCr AndAlso Not Rep = vbLf Then
                TexteAfficher = TexteAfficher & Mid(ModelGSM, I, 1)
            End If
        Next I

        For I = 1 To Len(TexteAfficher)
            Rep = Mid(TexteAfficher, I, 1)
            If Not Rep = " " Then
                ModelGSM = Mid(TexteAfficher, I)
                Exit For
            End If
        Next I

        For I = Len(ModelGSM) To 1 Step -1
            Rep = Mid(ModelGSM, I, 1)
            If Not Rep = " " Then
                TexteAfficher = Mid(ModelGSM, 1, I)
                Exit For
            End If
        Next I
        ModelGSM = TexteAfficher
    End Sub

    Public Function ConnectionToGSM() As Boolean
        Curseur(True)
        If Connection() Then
            ' AT+CMGF=0 selects PDU mode for SMS. On failure this reports an error and returns
            ' False without closing the port, which AppelNum closes afterwards.
            If Not EcritBuffer("AT+CMGF=0" & vbCr) Then
                MsgBox("Erreur GSM !", MsgBoxStyle.Exclamation)
                ConnectionToGSM = False
                GestionLed(0)
                Curseur(False)
                Exit Function
            End If
            ConnectionToGSM = True
        Else
            ConnectionToGSM = False
        End If
        Curseur(False)
    End Function

    Public Sub AppelNum(ByVal LeNum As String)
        Curseur(True)
        If ConnectionToGSM() Then
            LeNum = FiltreNum(LeNum)
            ' The trailing semicolon makes ATD place a voice call. The port is closed right after
            ' the dial reply, whether or not the link came up.
            EcritBuffer("ATD" & LeNum & ";" & vbCr)
            DoEvents()
        End If
        DeConnection()
        Curseur(False)
    End Sub

End Module
