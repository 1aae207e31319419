' Stand-in for Addot.Win32, the device registry wrapper: hands on to Microsoft.Win32.Registry,
' which Mono keeps in files.
Namespace Addot.Win32

    Public Class Registry
        Public Shared ReadOnly LocalMachine As New RegistryKey(Microsoft.Win32.Registry.LocalMachine)
    End Class

    Public Class RegistryKey
        Private ReadOnly Key As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal Key As Microsoft.Win32.RegistryKey)
            Me.Key = Key
        End Sub

        ''' <summary>
        ''' Nothing when the key does not exist.
        ''' </summary>
        Public Function OpenSubKey(ByVal Name As String) As RegistryKey
            Dim wKey As Microsoft.Win32.RegistryKey = Key.OpenSubKey(Name)
            If wKey Is Nothing Then Return Nothing
            Return New RegistryKey(wKey)
        End Function

        Public ReadOnly Property SubKeyCount() As Integer
            Get
                Return Key.SubKeyCount
            End Get
        End Property

        Public Function GetSubKeyNames() As String()
            Return Key.GetSubKeyNames()
        End Function

        Public Function GetValue(ByVal Name As String) As Object
            Return Key.GetValue(Name)
        End Function

        Public Sub Close()
            Key.Close()
        End Sub
    End Class
End Namespace
