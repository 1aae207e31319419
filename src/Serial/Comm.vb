' Wraps a serial port on Windows CE by calling the Coredll file and comm functions directly.
' Settings live in private fields, with parity, data bits and stop bits kept as flag bytes that
' the properties convert. Apart from the probe in the CommPort setter, nothing reaches the device
' until PortOpen is set to True, which runs Open to create the handle and apply the DCB, queue
' sizes and timeouts. Set the port and its properties first, then open, then call Input and
' Output, which return Nothing or do nothing while mintHandle is -1; setting PortOpen to False
' closes the handle.
Namespace Serial
Public Class Comm

#Region "Local variables"
   ''' <summary>
   ''' Native handle of the open port, or -1 (INVALID_HANDLE_VALUE) when closed; Input, Output and
   ''' PortOpen test it.
   ''' </summary>
   Private mintHandle As Integer
   Private mstrPort As String
   ''' <summary>
   ''' Holds one of the parity constants; their values are the DCB's own parity codes, so Open
   ''' copies it unchanged.
   ''' </summary>
   Private mbytParity As Byte
   ''' <summary>
   ''' Data and stop bits are held as the DATABITS_ and STOPBITS_ flag values, not counts; the
   ''' DataBits and StopBits properties translate them.
   ''' </summary>
   Private mbytDataBits As Byte
   Private mbytStopBits As Byte
   Private mintBaudRate As Integer
   Private mintTXBufferSize As Integer
   Private mintRXBufferSize As Integer
   ''' <summary>
   ''' Total read timeout in milliseconds, applied by Open; a change takes effect only at the next
   ''' open.
   ''' </summary>
   Private mintTimeout As Integer
   ''' <summary>
   ''' Both buffers are reallocated on each Output or Input call and keep the last data sent or
   ''' read.
   ''' </summary>
   Private mbytTxBuffer() As Byte
   Private mbytRxBuffer() As Byte
#End Region

#Region "API functions, constants, and types"

#Region "Constants"
   Private Const GENERIC_READ As Integer = &H80000000
   Private Const GENERIC_WRITE As Integer = &H40000000
   Private Const OPEN_EXISTING As Integer = 3
   Private Const INVALID_HANDLE_VALUE As Integer = -1
   Private Const PURGE_TXCLEAR As Integer = &H4
   Private Const PURGE_RXCLEAR As Integer = &H8

   ''' <summary>
   ''' One bit per setting; these values never reach the driver, because DataBits and StopBits turn
   ''' them into counts before Open builds the DCB.
   ''' </summary>
   Private Const STOPBITS_10 As Byte = &H1
   Private Const STOPBITS_15 As Byte = &H2
   Private Const STOPBITS_20 As Byte = &H4
   Private Const DATABITS_5 As Byte = &H1
   Private Const DATABITS_6 As Byte = &H2
   Private Const DATABITS_7 As Byte = &H4
   Private Const DATABITS_8 As Byte = &H8
   ''' <summary>
   ''' These are the Win32 parity codes: 0 none, 1 odd, 2 even, 3 mark, 4 space.
   ''' </summary>
   Private Const EVENPARITY As Byte = &H2
   Private Const MARKPARITY As Byte = &H3
   Private Const NOPARITY As Byte = &H0
   Private Const ODDPARITY As Byte = &H1
   Private Const SPACEPARITY As Byte = &H4

   ''' <summary>
   ''' The only rates the BaudRate setter accepts; the five-argument constructor stores its rate
   ''' without this check.
   ''' </summary>
   Private Const CBR_110 As Integer = 110
   Private Const CBR_300 As Integer = 300
   Private Const CBR_600 As Integer = 600
   Private Const CBR_1200 As Integer = 1200
   Private Const CBR_2400 As Integer = 2400
   Private Const CBR_4800 As Integer = 4800
   Private Const CBR_9600 As Integer = 9600
   Private Const CBR_14400 As Integer = 14400
   Private Const CBR_19200 As Integer = 19200
   Private Const CBR_38400 As Integer = 38400
   Private Const CBR_56000 As Integer = 56000
   Private Const CBR_57600 As Integer = 57600
   Private Const CBR_108800 As Integer = 108800
   Private Const CBR_115200 As Integer = 115200
   Private Const CBR_128000 As Integer = 128000
   Private Const CBR_256000 As Integer = 256000

   Private Const EV_RXCHAR As Integer = &H1
#End Region

#Region "Types"
   ''' <summary>
   ''' Fields follow the native COMMTIMEOUTS order and are passed ByRef to SetCommTimeouts; each
   ''' value is in milliseconds.
   ''' </summary>
   Private Structure COMMTIMEOUTS
      Dim ReadIntervalTimeout As Integer
      Dim ReadTotalTimeoutMultiplier As Integer
      Dim ReadTotalTimeoutConstant As Integer
      Dim WriteTotalTimeoutMultiplier As Integer
      Dim WriteTotalTimeoutConstant As Integer
   End Structure
   ''' <summary>
   ''' Passed ByRef to GetCommState and SetCommState. Its fields are filled in order, so do not
   ''' reorder them; the native flags share one 32-bit field, bit by bit, and the chars are
   ''' one byte each (28 bytes in all).
   ''' </summary>
   Private Structure DCB
      Dim DCBlength As Integer
      Dim BaudRate As Integer
      Dim fBitFields As Integer
      Dim wReserved As Short
      Dim XonLim As Short
      Dim XoffLim As Short
      Dim ByteSize As Byte
      Dim Parity As Byte
      Dim StopBits As Byte
      Dim XonChar As Char
      Dim XoffChar As Char
      Dim ErrorChar As Char
      Dim EofChar As Char
      Dim EvtChar As Char
      Dim wReserved1 As Short
   End Structure
   ''' <summary>
   ''' Declared as a class; Input passes a new zeroed instance and Output passes Nothing.
   ''' </summary>
   Private Class OVERLAPPED
      Public Internal As Integer
      Public InternalHigh As Integer
      Public Offset As Integer
      Public OffsetHigh As Integer
      Public hEvent As Integer
   End Class
#End Region

#Region "API declarations"

   ''' <summary>
   ''' Coredll is the Windows CE system library; these calls return nonzero on success and 0 on
   ''' failure, while CreateFile returns -1 on failure.
   ''' </summary>
   Private Declare Function GetCommState Lib "Coredll" _
                                         (ByVal hCommDev As Integer, _
                                          ByRef lpDCB As Comm.DCB) As Integer
   Private Declare Function PurgeComm Lib "Coredll" (ByVal hFile As Integer, _
                                                     ByVal dwFlags As Integer) As Integer
   Private Declare Function SetCommState Lib "Coredll" _
                                         (ByVal hFile As Integer, _
                                          ByRef lpDCB As Comm.DCB) As Integer
   Private Declare Function SetCommTimeouts Lib "Coredll" _
                                            (ByVal hFile As Integer, _
                                             ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
   Private Declare Function SetupComm Lib "Coredll" (ByVal hFile As Integer, _
                                                     ByVal dwInQueue As Integer, _
                                                     ByVal dwOutQueue As Integer) As Integer
   Private Declare Function CloseHandle Lib "Coredll" (ByVal hObject As Integer) As Integer
   Private Declare Function CreateFile Lib "Coredll" (ByVal lpFileName As String, _
                                                      ByVal dwDesiredAccess As Integer, _
                                                      ByVal dwShareMode As Integer, _
                                                      ByVal lpSecurityAttributes As Integer, _
                                                      ByVal dwCreationDisposition As Integer, _
                                                      ByVal dwFlagsAndAttributes As Integer, _
                                                      ByVal hTemplateFile As Integer) As Integer
   Private Declare Function ReadFile Lib "Coredll" (ByVal hFile As Integer, _
                                                    ByVal lpBuffer() As Byte, _
                                                    ByVal nNumberOfBytesToRead As Integer, _
                                                    ByRef lpNumberOfBytesRead As Integer, _
                                                    ByRef lpOverlapped As Comm.OVERLAPPED) As Integer
   Private Declare Function WriteFile Lib "Coredll" (ByVal hFile As Integer, _
                                                     ByVal lpBuffer() As Byte, _
                                                     ByVal nNumberOfBytesToWrite As Integer, _
                                                     ByRef lpNumberOfBytesWritten As Integer, _
                                                     ByVal lpOverlapped As Comm.OVERLAPPED) As Integer
#End Region

#End Region

#Region "Private functions"
   ''' <summary>
   ''' Closes any handle held in mintHandle, then opens the port and configures it, returning the
   ''' new handle or -1 when CreateFile fails. Data and stop bits are taken from the DataBits and
   ''' StopBits properties, which convert the same fields to counts, rather than from the flag
   ''' parameters.
   ''' </summary>
   Private Function Open(ByVal port As String, _
                         ByVal baudrate As Integer, _
                         ByVal parity As Byte, _
                         ByVal databits As Byte, _
                         ByVal stopbits As Byte, _
                         ByVal txbuffersize As Integer, _
                         ByVal rxbuffersize As Integer, _
                         ByVal timeout As Integer) As Integer
      Dim lRetVal As Integer
      Dim hFile As Integer
      Dim hComm As Integer
      Dim PortDCB As Comm.DCB
      Dim CTOUT As COMMTIMEOUTS

      hComm = INVALID_HANDLE_VALUE
      If (hComm = INVALID_HANDLE_VALUE) Then
         ' hComm is set to -1 just above, so the earlier handle is always closed and mintHandle is
         ' -1 before the new open.
         mintHandle = Close(mintHandle)
      Else
         Return INVALID_HANDLE_VALUE
      End If
      Application.DoEvents()
      ' Share mode 0 asks for exclusive access, and OPEN_EXISTING fails if no such port exists;
      ' with flags 0, all I/O on the handle is synchronous.
      hFile = CreateFile(port, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
      Application.DoEvents()

      ' On failure nothing is configured and -1 goes back to PortOpen, whose getter then reads
      ' False.
      If hFile <> INVALID_HANDLE_VALUE Then

         'Purge Serial Port
         lRetVal = PurgeComm(hFile, PURGE_TXCLEAR Or PURGE_RXCLEAR)

         'Get DCB
         PortDCB.DCBlength = System.Runtime.InteropServices.Marshal.SizeOf(PortDCB)
         ' GetCommState fills the DCB with the driver's current values, so fields not set below,
         ' such as XonLim, keep them; DCBlength must be set before the call. The bit-field line
         ' that follows keeps the upper 17 bits and sets the low 15 to &H1093.
         lRetVal = GetCommState(hFile, PortDCB)

         'DCB Structure properties, bit 0 up, the 17 spare high bits kept:
         'fBinary 1 (must be set to 1), fParity 1 (enable parity checking), fOutxCtsFlow 0 (CTS
         'flow control), fOutxDsrFlow 0 (DSR flow control), fDtrControl 1 (2 bits, DTR flow
         'control), fDsrSensitivity 0, fTXContinueOnXoff 1, fOutX 0 and fInX 0 (XON/XOFF flow
         'control), fErrorChar 0, fNull 0, fRtsControl 1 (2 bits, set handshaking to RTS
         'enabled), fAbortOnError 0
         PortDCB.fBitFields = (PortDCB.fBitFields And &HFFFF8000) Or &H1 Or &H2 Or &H10 Or &H80 Or &H1000
         PortDCB.StopBits = Me.StopBits - 1 'set number of stop bits: 0, 1, 2 for 1, 1.5, 2
         PortDCB.ByteSize = Me.DataBits 'set databits, as a count
         ' mbytParity already holds DCB codes, so no conversion is needed.
         PortDCB.Parity = parity   'set parity bit
         PortDCB.BaudRate = baudrate 'set baudrate
         PortDCB.XonChar = Chr(1)  'set XON character

         'Set commport parameters
         lRetVal = SetCommState(hFile, PortDCB)
         ' The input queue size comes from InputLen and the output size from OutputLen; the native
         ' order is input first, then output.
         lRetVal = SetupComm(hFile, rxbuffersize, txbuffersize)

         'Set the Read timeout constant
         CTOUT.ReadIntervalTimeout = 0
         CTOUT.ReadTotalTimeoutMultiplier = 0
         ' With interval and multiplier at 0, a read waits at most timeout milliseconds in total,
         ' however many bytes were asked for, then returns what has arrived; the default is 100
         ' ms.
         CTOUT.ReadTotalTimeoutConstant = timeout
         ' A write may take 10 ms per byte plus 100 ms, so a 20-byte Output has 300 ms.
         CTOUT.WriteTotalTimeoutMultiplier = 10
         CTOUT.WriteTotalTimeoutConstant = 100
         lRetVal = SetCommTimeouts(hFile, CTOUT)

      Else
         hFile = INVALID_HANDLE_VALUE
      End If
      Open = hFile

   End Function

   ''' <summary>
   ''' Closes the handle unless it is -1, and always returns -1, so callers assign the result back
   ''' to mintHandle to mark the port closed.
   ''' </summary>
   Private Function Close(ByVal handle As Integer) As Integer
      If handle <> INVALID_HANDLE_VALUE Then
         Dim retval As Integer
         retval = CloseHandle(handle)
         If retval < 0 Then
            Throw New System.Exception("Unable to close serial port.")
         End If
      End If

      Close = INVALID_HANDLE_VALUE
   End Function
#End Region

#Region "Public Properties"
   ''' <summary>
   ''' The setter throws unless the value is in the CBR_ list; the rate reaches the device only at
   ''' the next open.
   ''' </summary>
   Public Property BaudRate() As Integer
      Get
         BaudRate = mintBaudRate
      End Get
      Set(ByVal Value As Integer)

         If Value = CBR_110 Or Value = CBR_300 Or Value = CBR_600 _
         Or Value = CBR_1200 Or Value = CBR_2400 Or Value = CBR_4800 _
         Or Value = CBR_9600 Or Value = CBR_14400 Or Value = CBR_19200 _
         Or Value = CBR_38400 Or Value = CBR_56000 Or Value = CBR_57600 _
         Or Value = CBR_115200 Or Value = CBR_128000 Or Value = CBR_256000 _
         Or Value = CBR_108800 Then
            mintBaudRate = Value
         Else
            Throw New System.Exception("Invalid baud rate.")
         End If
      End Set
   End Property

   ''' <summary>
   ''' Raw native handle, -1 while the port is closed.
   ''' </summary>
   Public ReadOnly Property CommID() As Integer
      Get
         CommID = mintHandle
      End Get
   End Property


   ''' <summary>
   ''' Setting the port closes any open one, then probes it by opening and closing it at once. It
   ''' throws if the port cannot be opened, and leaves mintHandle at -1.
   ''' </summary>
   Public Property CommPort() As String
      Get
         CommPort = mstrPort
      End Get
      Set(ByVal Value As String)
         mintHandle = Close(mintHandle)
         ' The new name is stored before the probe, so it stays even when the probe throws.
         mstrPort = Value
         mintHandle = CreateFile(mstrPort, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
         If mintHandle = INVALID_HANDLE_VALUE Then
            Throw New System.Exception("Port is already in use.")
         Else
            mintHandle = Close(mintHandle)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Counts 5 to 8 map to the four flags, and any other value throws. Only those four flags are
   ''' ever stored, so the getter always returns a count.
   ''' </summary>
   Public Property DataBits() As Integer
      Get
         Select Case mbytDataBits
            Case DATABITS_5
               DataBits = 5
            Case DATABITS_6
               DataBits = 6
            Case DATABITS_7
               DataBits = 7
            Case DATABITS_8
               DataBits = 8
         End Select
      End Get
      Set(ByVal Value As Integer)
         Select Case Value
            Case 5
               mbytDataBits = DATABITS_5
            Case 6
               mbytDataBits = DATABITS_6
            Case 7
               mbytDataBits = DATABITS_7
            Case 8
               mbytDataBits = DATABITS_8
            Case Else
               Throw New System.Exception("Invalid number of data bits.")
         End Select
      End Set
   End Property

   ''' <summary>
   ''' Input queue size given to SetupComm at the next open, and the byte count Input uses when
   ''' asked for 0; 512 unless set.
   ''' </summary>
   Public Property InputLen() As Integer
      Get
         InputLen = mintRXBufferSize
      End Get
      Set(ByVal Value As Integer)
         mintRXBufferSize = Value
      End Set
   End Property

   ''' <summary>
   ''' Output queue size given to SetupComm at the next open; Output still writes the whole string
   ''' in one call.
   ''' </summary>
   Public Property OutputLen() As Integer
      Get
         OutputLen = mintTXBufferSize
      End Get
      Set(ByVal Value As Integer)
         mintTXBufferSize = Value
      End Set
   End Property

   Public Property Parity() As String
      Get
         Select Case mbytParity
            Case EVENPARITY
               Parity = "E"
            Case MARKPARITY
               Parity = "M"
            Case NOPARITY
               Parity = "N"
            Case ODDPARITY
               Parity = "O"
            Case SPACEPARITY
               Parity = "S"
         End Select
      End Get
      Set(ByVal Value As String)
         ' Only the first letter counts, and case is ignored, so "even" becomes "E"; an empty
         ' value reaches Case Else and throws.
         If Len(Value) > 1 Then
            Value = Value.Substring(0, 1)
         End If
         Value = UCase(Value)

         Select Case Value
            Case "E"
               mbytParity = EVENPARITY
            Case "M"
               mbytParity = MARKPARITY
            Case "N"
               mbytParity = NOPARITY
            Case "O"
               mbytParity = ODDPARITY
            Case "S"
               mbytParity = SPACEPARITY
            Case Else
               Throw New System.Exception("Invalid parity attribute.")
         End Select
      End Set
   End Property

   ''' <summary>
   ''' Reading reports whether a handle is held. Setting True opens the port again with the current
   ''' fields, and setting False closes it. Open does not throw when CreateFile fails, so read
   ''' PortOpen afterwards to learn whether the open worked.
   ''' </summary>
   Public Property PortOpen() As Boolean
      Get
         If mintHandle = INVALID_HANDLE_VALUE Then
            PortOpen = False
         Else
            PortOpen = True
         End If
      End Get
      Set(ByVal Value As Boolean)
         If Value = True Then
            mintHandle = Open(mstrPort, mintBaudRate, mbytParity, _
                              mbytDataBits, mbytStopBits, _
                              mintTXBufferSize, mintRXBufferSize, _
                              mintTimeout)
         Else
            mintHandle = Close(mintHandle)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Uses 1, 2 and 3 for one, one and a half, and two stop bits; Open subtracts 1 for the DCB, so
   ''' 3 becomes DCB value 2.
   ''' </summary>
   Public Property StopBits() As Integer
      Get
         Select Case mbytStopBits
            Case STOPBITS_10
               StopBits = 1
            Case STOPBITS_15
               StopBits = 2
            Case STOPBITS_20
               StopBits = 3
         End Select
      End Get
      Set(ByVal Value As Integer)
         Select Case Value
            Case 1
               mbytStopBits = STOPBITS_10
            Case 2
               mbytStopBits = STOPBITS_15
            Case 3
               mbytStopBits = STOPBITS_20
            Case Else
               Throw New System.Exception("Invalid number of stop bits.")
         End Select
      End Set
   End Property

   ''' <summary>
   ''' Read timeout in milliseconds; Open reads it only when the port is opened.
   ''' </summary>
   Public Property Timeout() As Integer
      Get
         Timeout = mintTimeout
      End Get
      Set(ByVal Value As Integer)
         mintTimeout = Value
      End Set
   End Property
#End Region

#Region "Public Functions"
   ''' <summary>
   ''' A number of 0 means read up to InputLen bytes. The bytes read are decoded as ASCII. On a read
   ''' failure the port is closed and an exception is thrown. When the port is closed,
   ''' Nothing is returned.
   ''' </summary>
   Public Function Input(Optional ByVal number As Integer = 0) As String
      Dim lRetVal As Integer
      Dim dwBytesRead As Integer
      Dim ovl As OVERLAPPED
      Dim enc As New System.Text.ASCIIEncoding()

      dwBytesRead = 0
      If number = 0 Then
         number = mintRXBufferSize
      End If

      If mintHandle <> INVALID_HANDLE_VALUE Then
         ' The receive buffer is reallocated each call to exactly number bytes.
         ReDim mbytRxBuffer(number - 1)
         ovl = New OVERLAPPED
         ' A successful read can return fewer bytes than asked, even none, once the read timeout
         ' expires; dwBytesRead holds the count.
         lRetVal = ReadFile(mintHandle, mbytRxBuffer, number, dwBytesRead, ovl)
         If lRetVal = 0 Then
            mintHandle = Close(mintHandle)
            Throw New System.Exception("Error reading COM:" & mstrPort)
         Else
            ' Only the bytes read are decoded, so asking for 512 when 3 bytes arrive gives a
            ' 3-character string.
            Return enc.GetString(mbytRxBuffer, 0, dwBytesRead)
         End If
      End If
   End Function

   ''' <summary>
   ''' Sets defaults only: COM1, 14400 baud, 8 data bits, no parity, 1 stop bit, 512-byte queues and
   ''' a 100 ms timeout; the port stays closed.
   ''' </summary>
   Public Sub New()
      mintHandle = INVALID_HANDLE_VALUE   '-1 indicates that port is closed
      mstrPort = "COM1"
      mbytParity = NOPARITY
      mbytDataBits = DATABITS_8
      mbytStopBits = STOPBITS_10
      mintBaudRate = CBR_14400
      mintTXBufferSize = 512
      mintRXBufferSize = 512
      mintTimeout = 100
   End Sub

   ''' <summary>
   ''' Starts from the same defaults, then applies the arguments leniently. The rate is stored
   ''' unchecked, parity must be an exact uppercase letter, and unknown parity, data bits or stop
   ''' bits fall back to none, 8 and 1 instead of throwing. The port name skips the CommPort probe.
   ''' </summary>
   Public Sub New(ByVal port As String, _
                  ByVal baudrate As Integer, _
                  ByVal parity As String, _
                  ByVal databits As Integer, _
                  ByVal stopbits As Integer)

      mintHandle = INVALID_HANDLE_VALUE   '-1 indicates that port is closed
      mstrPort = "COM1"
      mbytParity = NOPARITY
      mbytDataBits = DATABITS_8
      mbytStopBits = STOPBITS_10
      mintBaudRate = CBR_14400
      mintTXBufferSize = 512
      mintRXBufferSize = 512
      mintTimeout = 100

      mstrPort = port
      mintBaudRate = baudrate
      Select Case parity
         Case "E"
            mbytParity = EVENPARITY
         Case "M"
            mbytParity = MARKPARITY
         Case "O"
            mbytParity = ODDPARITY
         Case "S"
            mbytParity = SPACEPARITY
         Case Else
            mbytParity = NOPARITY
      End Select

      Select Case databits
         Case 5
            mbytDataBits = DATABITS_5
         Case 6
            mbytDataBits = DATABITS_6
         Case 7
            mbytDataBits = DATABITS_7
         Case Else
            mbytDataBits = DATABITS_8
      End Select

      Select Case stopbits
         Case 2
            mbytStopBits = STOPBITS_15
         Case 3
            mbytStopBits = STOPBITS_20
         Case Else
            mbytStopBits = STOPBITS_10
      End Select
   End Sub

   ''' <summary>
   ''' Sends Value in one WriteFile call while the port is open; nothing happens while it is closed.
   ''' </summary>
   Public Sub Output(ByVal Value As String)
      Dim dwBytesWritten As Integer
      Dim lRetVal As Integer
      Dim dwBytesToWrite As Integer = 0
      Dim ovl As OVERLAPPED = Nothing
      dwBytesWritten = 0
      Dim enc As New System.Text.ASCIIEncoding()

      If mintHandle <> INVALID_HANDLE_VALUE Then
         ReDim mbytTxBuffer(Value.Length - 1)
         ' ASCIIEncoding gives one byte per character, so Value.Length is also the byte count;
         ' characters outside ASCII are sent as '?'.
         mbytTxBuffer = enc.GetBytes(Value)
         dwBytesToWrite = Value.Length
         ' ovl is Nothing, so the write is synchronous and returns when done or when the write
         ' timeout set by Open expires.
         lRetVal = WriteFile(mintHandle, mbytTxBuffer, dwBytesToWrite, _
                             dwBytesWritten, ovl)
      End If
   End Sub
#End Region

End Class
End Namespace
