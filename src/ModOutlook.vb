' Holds contact data in two shapes and looks contacts up through PocketOutlook. ContactOutlook
' carries a contact's name fields, phone numbers and Oid, while ValContact carries the local
' record of display name, photo path and ids. RetrouveContactOutlook and
' RetrouveContactOutlookByFileName each build a filter string and pass it to
' RetrouveContactOutlookFiltre. That function opens a session, takes the first match in the
' default contacts folder and copies its phone numbers and Oid.
Imports PocketOutlook


Module ModOutlook
    Public Structure ContactOutlook
        Dim FileAs As String
        Dim MobileTelephoneNumber As String
        Dim CarTelephoneNumber As String
        Dim RadioTelephoneNumber As String
        Dim FirstName As String
        Dim LastName As String
        Dim CompanyName As String
        Dim HomeTelephoneNumber As String
        Dim Home2TelephoneNumber As String
        Dim BusinessTelephoneNumber As String
        Dim Business2TelephoneNumber As String
        Dim AssistantTelephoneNumber As String
        Dim IdOutlook As Long

        ''' <summary>
        ''' The optional numbers default to Nothing, and IdOutlook defaults to 0.
        ''' </summary>
        Public Sub New(ByVal FileAs As String, ByVal MobileTelephoneNumber As String, ByVal CarTelephoneNumber As String, Optional ByVal RadioTelephoneNumber As String = Nothing, Optional ByVal HomeTelephoneNumber As String = Nothing, Optional ByVal Home2TelephoneNumber As String = Nothing, Optional ByVal BusinessTelephoneNumber As String = Nothing, Optional ByVal Business2TelephoneNumber As String = Nothing, Optional ByVal AssistantTelephoneNumber As String = Nothing, Optional ByVal IdOutlook As Long = Nothing)
            Me.FileAs = FileAs
            Me.LastName = LastName
            Me.FirstName = FirstName
            Me.CompanyName = CompanyName
            Me.MobileTelephoneNumber = MobileTelephoneNumber
            Me.CarTelephoneNumber = CarTelephoneNumber
            Me.RadioTelephoneNumber = RadioTelephoneNumber
            Me.HomeTelephoneNumber = HomeTelephoneNumber
            Me.Home2TelephoneNumber = Home2TelephoneNumber
            Me.BusinessTelephoneNumber = BusinessTelephoneNumber
            Me.Business2TelephoneNumber = Business2TelephoneNumber
            Me.AssistantTelephoneNumber = AssistantTelephoneNumber
            Me.IdOutlook = IdOutlook
        End Sub
    End Structure

    ''' <summary>
    ''' Local record for one contact, filled from a Contact table row in GenerePlancheContact.
    ''' </summary>
    Public Structure ValContact
        Dim NomAffiche As String
        Dim Photo As String
        Dim IdOutlook As Long
        Dim IdContact As Long


        Public Sub New(ByVal NomAffiche As String, ByVal Photo As String, ByVal IdOutlook As Long, ByVal IdContact As Long)
            Me.NomAffiche = NomAffiche
            Me.Photo = Photo
            Me.IdOutlook = IdOutlook
            Me.IdContact = IdContact
        End Sub
    End Structure

    Public LesContactOutlook(1) As ContactOutlook

    ''' <summary>
    ''' Passed to GetDefaultFolder to open the contacts folder.
    ''' </summary>
    Public Const folderContactsConst As Integer = 10

    Public Function RetrouveContactOutlook(ByVal lid As Long) As ContactOutlook
        ' Format with an empty format string gives the plain number, so 42 becomes the filter
        ' [Oid] = 42.
        Return RetrouveContactOutlookFiltre("[Oid] = " & Format(lid, ""))
    End Function

    ''' <summary>
    ''' The same lookup by FileAs, e.g. a name read from the call log.
    ''' </summary>
    Public Function RetrouveContactOutlookByFileName(ByVal Nom As String) As ContactOutlook
        ' Nom is wrapped in double quotes, so X gives [FileAs] = "X".
        Return RetrouveContactOutlookFiltre("[FileAs] = " & ControlChars.Quote & Nom & ControlChars.Quote)
    End Function

    Private Function RetrouveContactOutlookFiltre(ByVal sFiltre As String) As ContactOutlook
        Dim OlApp As New Application
        Dim Contact As Contact
        Dim LesContacts As ItemCollection
        Dim ContactTrouve As ModOutlook.ContactOutlook

        ' The wait cursor is shown for the whole lookup and restored at the end. The DoEvents
        ' calls let the form repaint between the slow steps.
        Curseur(True)

        OlApp.Logon()
        DoEvents()

        LesContacts = OlApp.GetDefaultFolder(folderContactsConst).Items.Restrict(sFiltre)
        DoEvents()

        DoEvents()
        ' Only the first match is used. With no match, the returned structure keeps its defaults:
        ' Nothing strings and IdOutlook 0. Names and company are never copied, so FirstName,
        ' LastName and CompanyName stay Nothing either way.
        If LesContacts.Count > 0 Then
            ' Items in the collection are indexed from 1.
            Contact = LesContacts.Item(1)
            ContactTrouve.FileAs = Contact.FileAs
            ContactTrouve.MobileTelephoneNumber = Contact.MobileTelephoneNumber
            ContactTrouve.HomeTelephoneNumber = Contact.HomeTelephoneNumber
            ContactTrouve.Home2TelephoneNumber = Contact.Home2TelephoneNumber
            ContactTrouve.CarTelephoneNumber = Contact.CarTelephoneNumber
            ContactTrouve.RadioTelephoneNumber = Contact.RadioTelephoneNumber
            ContactTrouve.BusinessTelephoneNumber = Contact.BusinessTelephoneNumber
            ContactTrouve.Business2TelephoneNumber = Contact.Business2TelephoneNumber
            ContactTrouve.AssistantTelephoneNumber = Contact.AssistantTelephoneNumber
            ContactTrouve.IdOutlook = Contact.Oid
        End If
        OlApp.Logoff()
        DoEvents()

        Curseur(False)

        RetrouveContactOutlookFiltre = ContactTrouve
    End Function
End Module
