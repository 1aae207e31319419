Imports System.Runtime.InteropServices

''' <summary>
''' Sends text messages through sms.dll. Each call opens its own handle, sends one message and
''' closes the handle again.
''' </summary>
Public Class SMS

    Public Structure MsgSize
        Public MsgSz As Integer 'Size of SMS message in bytes
    End Structure
    Public Structure ProviderDataSize
        Public ProvDataSize As Integer 'Size of provider specific data in bytes
    End Structure

#Region "Provider specific data information"

    Public Enum PROVIDER_SPECIFIC_MESSAGE_CLASS As Integer
        PS_MESSAGE_CLASS0 = 0
        PS_MESSAGE_CLASS1 = 1
        PS_MESSAGE_CLASS2 = 2
        PS_MESSAGE_CLASS3 = 3
    End Enum

    Private Enum PROVIDER_SPECIFIC_REPLACE_OPTION As Integer
        PSRO_NONE = 0           '  No replace option included in storage instance.
        PSRO_REPLACE_TYPE1 = 1
        PSRO_REPLACE_TYPE2 = 2
        PSRO_REPLACE_TYPE3 = 3
        PSRO_REPLACE_TYPE4 = 4
        PSRO_REPLACE_TYPE5 = 5
        PSRO_REPLACE_TYPE6 = 6
        PSRO_REPLACE_TYPE7 = 7
        PSRO_RETURN_CALL = 8
        PSRO_DEPERSONALIZATION = 9
    End Enum

    Private Structure TEXT_PROVIDER_SPECIFIC_DATA
        Public dwMessageOptions As Long '  Message options (0 - Ignore this parameter,
        '  PS_MESSAGE_OPTION... - one of the Microsoft
        '  Text SMS Protocol defined constants)
        Public psMessageClass As PROVIDER_SPECIFIC_MESSAGE_CLASS ' Message class - one of the Microsoft
        '  Text SMS Protocol defined constants
        Public psReplaceOption As PROVIDER_SPECIFIC_REPLACE_OPTION  ' Replace option - one of the
        '  Microsoft Text SMS Protocol
        '  defined constants
    End Structure

#End Region

    Private Enum SMS_DATA_ENCODING As Integer
        SMSDE_OPTIMAL = 0
        SMSDE_GSM = 1
        SMSDE_UCS2 = 2
    End Enum

    'Constants
    Private Shared SMS_MSGTYPE_TEXT As String = "Microsoft Text SMS Protocol"
    Private Shared SMS_MODE_SEND As Long = 2
    Private Shared SMS_OPTION_DELIVERY_NONE As Long = 0
    Private Shared SMS_OPTION_DELIVERY_NO_RETRY As Long = 1
    Private Shared PS_MESSAGE_OPTION_NONE As Long = 0

    'API declarations
    <System.Runtime.InteropServices.DllImport("sms.dll")> _
    Private Shared Function SmsOpen( _
        ByVal ptsMessageProtocol As String, _
        ByVal dwMessageModes As Integer, _
        ByRef psmshHandle As IntPtr, _
        ByVal phMessageAvailableEvent As IntPtr) _
        As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("sms.dll")> _
    Private Shared Function SmsSendMessage( _
        ByVal smshHandle As IntPtr, _
        ByVal psmsaSMSCAddress As Integer, _
        ByVal psmsaDestinationAddress As IntPtr, _
        ByVal pstValidityPeriod As Integer, _
        ByVal pbData As IntPtr, _
        ByVal dwDataSize As Integer, _
        ByVal pbProviderSpecificData() As Byte, _
        ByVal dwProviderSpecificDataSize As Integer, _
        ByVal smsdeDataEncoding As Integer, _
        ByVal dwOptions As Integer, _
        ByVal psmsmidMessageID As Integer) _
        As IntPtr    'Returns int, actually
    End Function

    <System.Runtime.InteropServices.DllImport("sms.dll")> _
    Private Shared Function SmsClose( _
        ByVal smshHandle As IntPtr) _
        As IntPtr    'Returns int, actually
    End Function

    ''' <summary>
    ''' Failures while opening, building or sending are shown in a message box and not rethrown, so
    ''' the caller cannot tell whether the message left. SmsClose is attempted and the buffers are
    ''' freed in every case.
    ''' </summary>
    Public Shared Sub SendMessage(ByVal sPhoneNumber As String, ByVal sMessage As String)
        Dim hsms As IntPtr = IntPtr.Zero
        Dim SMSHandle As IntPtr = IntPtr.Zero
        Dim MessagePTR As IntPtr
        Dim PhoneAddressPTR As IntPtr
        Dim mySD() As Byte
        Dim bAddressType() As Byte
        Dim bAddressBuffer() As Byte
        Dim ByteArray() As Byte

        PhoneAddressPTR = IntPtr.Zero
        MessagePTR = IntPtr.Zero
        ' An upper bound of 12 gives 13 bytes, and only the first 12 are passed as
        ' provider-specific data. All of them stay zero.
        ReDim mySD(12)

        Try
            'open sms
            hsms = SmsOpen(SMS_MSGTYPE_TEXT, SMS_MODE_SEND, SMSHandle, IntPtr.Zero)
            ' SmsOpen returns 0 on success. Any other result throws before any unmanaged memory is
            ' allocated.
            If Not (hsms.ToInt32 = 0) Then
                Throw New System.Exception("Could not open SMS.")
            End If

            '*** Build the TAPI phone number information ***

            'Build phone address type array because it is used as part
            'of the phone address
            '(VB doesn't seem to like doing all of this on one line?)
            bAddressType = BitConverter.GetBytes(0)

            'Convert the phone number to byte array
            bAddressBuffer = System.Text.Encoding.Unicode.GetBytes(sPhoneNumber)

            'Put it all together
            ReDim ByteArray(bAddressType.Length + bAddressBuffer.Length + 1)
            ' Address layout is a 4-byte address type (0) followed by the UTF-16 number. For "123"
            ' that is 4 + 6 = 10 bytes, and the upper bound of 11 adds two zero bytes at the end,
            ' the wide terminator.
            System.Array.Copy(bAddressType, 0, ByteArray, 0, bAddressType.Length)
            System.Array.Copy(bAddressBuffer, 0, ByteArray, bAddressType.Length, bAddressBuffer.Length)

            'Setup unmanaged a pointer
            PhoneAddressPTR = Marshal.AllocHLocal(ByteArray.Length)

            'No need to pass this as a byval because we are doing a COPY
            System.Runtime.InteropServices.Marshal.Copy(ByteArray, 0, PhoneAddressPTR, ByteArray.Length) 'Marshall the data

            '*** Build the message data and copy to unmanaged pointer ***

            Dim sABK() As Byte = System.Text.Encoding.Unicode.GetBytes(sMessage)
            'Setup unmanaged a pointer
            MessagePTR = Marshal.AllocHLocal(sABK.Length)

            'No need to pass this as a byval because we are doing a COPY
            System.Runtime.InteropServices.Marshal.Copy(sABK, 0, MessagePTR, sABK.Length) 'Marshall the data

            'Send it
            hsms = SmsSendMessage( _
                SMSHandle, _
                0, _
                PhoneAddressPTR, _
                0, _
                MessagePTR, _
                sABK.Length, _
                mySD, _
                12, _
                CType(SMS_DATA_ENCODING.SMSDE_OPTIMAL, Integer), _
                CType(SMS_OPTION_DELIVERY_NONE, Integer), _
                0)
            If Not (hsms.ToInt32 = 0) Then
                Throw New System.Exception("Could not send SMS.")
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        'close sms
        Try
            ' Runs even when SmsOpen failed or threw, in which case SMSHandle may still be
            ' IntPtr.Zero.
            hsms = SmsClose(SMSHandle)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Marshal.FreeHLocal(PhoneAddressPTR)
        Marshal.FreeHLocal(MessagePTR)
    End Sub

End Class
