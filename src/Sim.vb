Imports System.Runtime.InteropServices

''' <summary>
''' Reads the handset's own number through sms.dll and the operator name from a SIM record through
''' cellcore.dll.
''' </summary>
Public Class Sim
    Public Structure SimRecord
        Dim cbSize As IntPtr
        Dim dwParams As IntPtr
        Dim dwRecordType As IntPtr
        Dim dwItemCount As IntPtr
        Dim dwSize As IntPtr
    End Structure

    ''' <summary>
    ''' The same address is used both to query the record's size and type and to read it.
    ''' </summary>
    Private Shared SERVICE_PROVIDER As Long = &H6F46

    'SIM Functions
    <System.Runtime.InteropServices.DllImport("sms.dll")> _
    Private Shared Function SmsGetPhoneNumber( _
        ByVal psmsaAddress As IntPtr _
    ) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("cellcore.dll")> _
    Private Shared Function SimInitialize( _
        ByVal dwFlags As IntPtr, _
        ByVal lpfnCallBack As IntPtr, _
        ByVal dwParam As IntPtr, _
        ByRef lphSim As IntPtr _
    ) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("cellcore.dll")> _
    Private Shared Function SimGetRecordInfo( _
        ByVal hSim As IntPtr, _
        ByVal dwAddress As IntPtr, _
        ByRef lpSimRecordInfo As SimRecord _
        ) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("cellcore.dll")> _
    Private Shared Function SimReadRecord( _
        ByVal hSim As IntPtr, _
        ByVal dwAddress As IntPtr, _
        ByVal dwRecordType As IntPtr, _
        ByVal dwIndex As IntPtr, _
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray)> _
        ByVal lpData() As Byte, _
        ByVal dwBufferSize As IntPtr, _
        ByRef lpdwBytesRead As IntPtr _
    ) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("cellcore.dll")> _
    Private Shared Function SimDeinitialize( _
        ByVal hSim As IntPtr _
    ) As IntPtr
    End Function

    ''' <summary>
    ''' The buffer is 516 bytes (upper bound 515): the 4-byte address type, then 256 wide chars. A
    ''' non-zero result from SmsGetPhoneNumber, or a failing call, throws.
    ''' </summary>
    Public Shared Function GetPhoneNumber() As PhoneAddress
        Dim bBuff(515) As Byte
        Dim PhoneNumber As New PhoneAddress
        Dim PhoneNumberPTR As IntPtr
        Dim AddressPTR As IntPtr
        Dim returnVal As IntPtr = IntPtr.Zero

        'Setup unmanaged a pointer
        PhoneNumberPTR = Marshal.AllocHLocal(bBuff.Length)

        Try
            'Get the phone number as a phone address
            returnVal = SmsGetPhoneNumber(PhoneNumberPTR)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            returnVal = New IntPtr(-1)
        End Try

        'Deallocated here only on failure, because data pointer is still needed!
        'IntPtr.Zero is not equal to "" or vbnullstring
        '(which are both equal to eachother in VB)
        If Not (returnVal.ToInt32 = 0) Then
            Marshal.FreeHLocal(PhoneNumberPTR)
            Throw New System.Exception("Could not get phone number from SIM")
        End If

        'Marshal "back" the data
        'read ADDRESS TYPE
        PhoneNumber.AddressType = System.Runtime.InteropServices.Marshal.ReadInt32(PhoneNumberPTR)

        'skip ADDRESS TYPE
        AddressPTR = System.Runtime.InteropServices.Marshal.SizeOf(PhoneNumber.AddressType) + PhoneNumberPTR.ToInt32

        'The next 512bytes are a wide char array so read it as Unicode
        PhoneNumber.Address = System.Runtime.InteropServices.Marshal.PtrToStringUni(AddressPTR)
        Marshal.FreeHLocal(PhoneNumberPTR)

        Return PhoneNumber
    End Function

    ''' <summary>
    ''' Steps are: initialise, get record info, read record 0, keep printable bytes, deinitialise.
    ''' Any non-zero result from the three SIM calls throws "Could not…" exceptions, after
    ''' deinitialising once initialised.
    ''' </summary>
    Public Shared Function GetServiceProvider() As String
        Dim bData() As Byte
        Dim bData2() As Byte
        Dim lpdwBytesRead As IntPtr
#Region "Variable Declaration"
        Dim hSim As IntPtr = IntPtr.Zero
        Dim dwReserved As IntPtr = IntPtr.Zero
        Dim lphSim As IntPtr = IntPtr.Zero
        Dim lpfnCallBack As IntPtr = IntPtr.Zero
        Dim dwParam As IntPtr = IntPtr.Zero
        Dim returnVal As IntPtr = IntPtr.Zero
#End Region
        Dim i As Integer, x As Integer
        Dim SimData As New SimRecord()

        returnVal = SimInitialize(dwReserved, lpfnCallBack, dwParam, hSim)
        If Not (returnVal.ToInt32 = 0) Then
            Throw New System.Exception("Could not initialize SMS.")
        End If

        'Get the database record information
        Dim Lint As Long
        SimData = Nothing
        SimData.cbSize = Marshal.AllocHLocal(System.Runtime.InteropServices.Marshal.SizeOf(Lint))
        ' Overwrites the value set on the previous line with the marshalled size of SimRecord,
        ' which is five IntPtr fields.
        SimData.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(SimData)
        returnVal = SimGetRecordInfo(hSim, SERVICE_PROVIDER, SimData)

        If Not (returnVal.ToInt32 = 0) Then
            SimDeinitialize(hSim)
            Throw New System.Exception("Could not read service provider info from SMS.")
        End If

        'Need One extra for a null character and a little extra for some reason
        ReDim bData(SimData.dwSize.ToInt32 + 1)

        'Initialize the output buffer
        lpdwBytesRead = IntPtr.Zero

        'Read Record
        returnVal = SimReadRecord(hSim, SERVICE_PROVIDER, SimData.dwRecordType, IntPtr.Zero, bData, bData.Length, lpdwBytesRead)
        If Not (returnVal.ToInt32 = 0) Then
            SimDeinitialize(hSim)
            Throw New System.Exception("Could not read service provider  from SMS.")
        End If

        'Remove the non printable characters from the user data field
        ReDim bData2(lpdwBytesRead.ToInt32)
        x = 0
        ' Indexes 0 through lpdwBytesRead inclusive, so one byte more than the count read is
        ' examined.
        For i = 0 To lpdwBytesRead.ToInt32
            ' Keeps bytes 20 to 124 inclusive. 'A' (65) is kept, while 10 and 255 are dropped.
            If bData(i) > 19 And bData(i) < 125 Then
                bData2(x) = bData(i)
                x = x + 1
            End If
        Next

        'Close the connection
        SimDeinitialize(hSim)

        'Convert the user data to a string and return it
        Return System.Text.Encoding.ASCII.GetString(bData2, 0, x)
    End Function

End Class
