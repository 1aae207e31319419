Imports System.Runtime.InteropServices

''' <summary>
''' Places voice calls through PhoneMakeCall in phone.dll.
''' </summary>
Public Class Phone
    Private Structure PhoneMakeCallInfo
        Dim cbSize As Integer          'Specifies the size of the structure.
        Dim dwFlags As Integer         'Indicates how the voice call is placed, prompt, or does not prompt the user before initiating the call.
        Dim pszDestAddress As IntPtr   'Points to a string that contains the phone number
        '   to be dialed if the PmcfUseDialingRules flag
        '   is not specified in dwFlags.
        '   String must be delimited either by a terminating
        '   null character or by 12 non-null characters.
        '   If the pszDestAddress parameter is NULL or
        '   points to a NULL string, the phone dialer is
        '   launched without dialing a number. The
        '   PmcfUseDialingRules flag must not be set in
        '   dwFlags.
        '   This parameter is ignored if the
        '   PmcfUseDialingRules flag is set in dwFlags.
        Dim pszAppName As IntPtr       'Name of the application to be displayed in the phone
        '   dialer user interface.
        '   String must be delimited either by a terminating
        '   null character or by 12 non-null characters.
        '   It is recommended that you use your application's
        '   ExeName.
        Dim pszCalledParty As IntPtr   'Destination of the phone call to be displayed in the
        '   phone dialer user interface.
        '   String must be delimited either by a terminating
        '   null character or by 12 non-null characters.
        Dim pszComment As IntPtr       'Comment to be displayed in the phone dialer user
        '   interface.
        '   String must be delimited either by a terminating
        '   null character or by 12 non-null characters.
    End Structure

    '=========================================================================
    'Flags for the MakeCall
    '=========================================================================
    Private Shared PMCF_DEFAULT As Integer = 1
    Private Shared PMCF_PROMPTBEFORECALLING As Integer = 2

    Private Shared MCF_PROMPTBEFORECALLING As Integer = 2

    '=========================================================================
    'API Declarations
    '=========================================================================

    'TAPI Function
    <System.Runtime.InteropServices.DllImport("phone.dll")> _
    Private Shared Function PhoneMakeCall( _
        ByRef ppmci As PhoneMakeCallInfo _
    ) As IntPtr
    End Function

    ''' <summary>
    ''' Dials without asking the user first.
    ''' </summary>
    Public Shared Sub MakeCall(ByVal PhoneNumber As String)
        MakeCall(PhoneNumber, False)
    End Sub

    ''' <summary>
    ''' PromptBeforeCall True sets PMCF_PROMPTBEFORECALLING (2) so the dialer asks the user before
    ''' dialling. False sets PMCF_DEFAULT (1).
    ''' </summary>
    Public Shared Sub MakeCall(ByVal PhoneNumber As String, ByVal PromptBeforeCall As Boolean)
        Dim pmcf As New PhoneMakeCallInfo
        Dim PhoneNumberPTR As IntPtr

        'The string buffer must have a terminting null character

        PhoneNumber = PhoneNumber.Insert(PhoneNumber.Length, vbNullChar)
        Dim PhoneCharArray() As Char
        PhoneCharArray = PhoneNumber.ToCharArray()

        'Fill the PhoneMakeCallInfo struct
        pmcf.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(pmcf)


        'Setup unmanaged a pointer, two bytes a character
        PhoneNumberPTR = Marshal.AllocHLocal(PhoneCharArray.Length * 2)

        'No need to pass this as a byval because we are doing a COPY
        System.Runtime.InteropServices.Marshal.Copy(PhoneCharArray, 0, PhoneNumberPTR, PhoneCharArray.Length) 'Marshall the data
        ' Only the destination is filled in. The application name, called party and comment stay
        ' IntPtr.Zero.
        pmcf.pszDestAddress = PhoneNumberPTR

        If (PromptBeforeCall = True) Then
            pmcf.dwFlags = PMCF_PROMPTBEFORECALLING
        Else
            pmcf.dwFlags = PMCF_DEFAULT
        End If

        ' The result is not inspected, so the outcome of the call never reaches the caller.
        PhoneMakeCall(pmcf)
        Marshal.FreeHLocal(PhoneNumberPTR)
    End Sub

End Class
