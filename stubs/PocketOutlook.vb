' Stand-in for the device's contacts store (PocketOutlook). The store is Contacts.xml beside the
' running program: <Contacts><Contact><Oid>1</Oid><FileAs>...</FileAs>...</Contact></Contacts>.
' No file means an empty store.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace PocketOutlook

    Public Enum OlDefaultFolders
        olFolderContacts = 10
    End Enum

    Public Class Application
        Private Store As DataTable

        ''' <summary>
        ''' Reads the store as it stands now; any field left out reads as "".
        ''' </summary>
        Public Sub Logon()
            Dim wFichier As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Contacts.xml")
            Store = New DataTable("Contact")
            Store.Columns.Add("Oid", GetType(Integer))
            For Each wNom As String In Contact.Champs
                Store.Columns.Add(wNom, GetType(String)).DefaultValue = ""
            Next
            If Not File.Exists(wFichier) Then Return
            For Each wNoeud As Xml.XmlElement In LireContacts(wFichier)
                Dim wRow As DataRow = Store.NewRow
                For Each wChamp As Xml.XmlElement In wNoeud.ChildNodes.OfType(Of Xml.XmlElement)()
                    If Store.Columns.Contains(wChamp.Name) Then wRow(wChamp.Name) = wChamp.InnerText
                Next
                Store.Rows.Add(wRow)
            Next
        End Sub

        Private Shared Function LireContacts(ByVal Fichier As String) As Xml.XmlNodeList
            Dim wDoc As New Xml.XmlDocument
            wDoc.Load(Fichier)
            Return wDoc.SelectNodes("/Contacts/Contact")
        End Function

        Public Sub Logoff()
            Store = Nothing
        End Sub

        ''' <summary>
        ''' The Folder argument is ignored here and the contacts store comes back for any value,
        ''' unlike Pocket Outlook on the device, whose GetDefaultFolder returns the folder that the
        ''' argument names, such as the calendar or the tasks.
        ''' </summary>
        Public Function GetDefaultFolder(ByVal Folder As OlDefaultFolders) As Folder
            Return New Folder(New ItemCollection(Store.Select()))
        End Function
    End Class

    Public Class Folder
        Public ReadOnly Items As ItemCollection

        Friend Sub New(ByVal Items As ItemCollection)
            Me.Items = Items
        End Sub
    End Class

    Public Class ItemCollection
        Private ReadOnly Rows() As DataRow

        Friend Sub New(ByVal Rows() As DataRow)
            Me.Rows = Rows
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Rows.Length
            End Get
        End Property

        ''' <summary>
        ''' 1-based, as on the device.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As Contact
            Return New Contact(Rows(Index - 1))
        End Function

        ''' <summary>
        ''' Evaluates a device filter such as [FileAs] >= "C" AND ( [MobileTelephoneNumber] <> "" ):
        ''' its double-quoted strings become DataTable literals.
        ''' </summary>
        Public Function Restrict(ByVal Filter As String) As ItemCollection
            Dim wFiltre As String = Regex.Replace(Filter, """([^""]*)""", Function(m) "'" & m.Groups(1).Value.Replace("'", "''") & "'")
            If Rows.Length = 0 Then Return Me
            Return New ItemCollection(Rows.Intersect(Rows(0).Table.Select(wFiltre)).ToArray())
        End Function
    End Class

    Public Class Contact
        Friend Shared ReadOnly Champs() As String = {"FileAs", "FirstName", "LastName", "CompanyName", _
            "MobileTelephoneNumber", "HomeTelephoneNumber", "Home2TelephoneNumber", "CarTelephoneNumber", _
            "RadioTelephoneNumber", "BusinessTelephoneNumber", "Business2TelephoneNumber", "AssistantTelephoneNumber"}
        Private ReadOnly Row As DataRow

        Friend Sub New(ByVal Row As DataRow)
            Me.Row = Row
        End Sub

        Public ReadOnly Property Oid() As Integer
            Get
                Return Row("Oid")
            End Get
        End Property
        Public ReadOnly Property FileAs() As String
            Get
                Return Row("FileAs")
            End Get
        End Property
        Public ReadOnly Property FirstName() As String
            Get
                Return Row("FirstName")
            End Get
        End Property
        Public ReadOnly Property LastName() As String
            Get
                Return Row("LastName")
            End Get
        End Property
        Public ReadOnly Property CompanyName() As String
            Get
                Return Row("CompanyName")
            End Get
        End Property
        Public ReadOnly Property MobileTelephoneNumber() As String
            Get
                Return Row("MobileTelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property HomeTelephoneNumber() As String
            Get
                Return Row("HomeTelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property Home2TelephoneNumber() As String
            Get
                Return Row("Home2TelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property CarTelephoneNumber() As String
            Get
                Return Row("CarTelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property RadioTelephoneNumber() As String
            Get
                Return Row("RadioTelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property BusinessTelephoneNumber() As String
            Get
                Return Row("BusinessTelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property Business2TelephoneNumber() As String
            Get
                Return Row("Business2TelephoneNumber")
            End Get
        End Property
        Public ReadOnly Property AssistantTelephoneNumber() As String
            Get
                Return Row("AssistantTelephoneNumber")
            End Get
        End Property
    End Class
End Namespace
