' Keeps the program's own list of contacts in the DataSet DataPECaller, stored as User.xml with
' its schema in UserS.xml under AppPath. ChargerData must run first, since the other members use
' the DataSet it creates. Rows are found with DataTable.Select filters on IdContact or IdOutlook.
' AjouterContact adds or updates a row and then saves, while ModifContact and EffaceContact change
' only the table in memory.
Option Strict Off
Option Explicit On

Imports System.IO

Module ModData

    Public DataPECaller As System.Data.DataSet
    Private Const FichierData = "User"

    Public Sub ChargerData()

        Dim wFichier As String

        wFichier = AppPath & "\User.xml"
        DataPECaller = New System.Data.DataSet("PECaller")

        ' Both files are needed. If either one is missing, the Contact table is built and its schema
        ' written; the rows of a User.xml already there are read back before EnregistrerData.
        If File.Exists(wFichier) And File.Exists(AppPath & "\UserS.xml") Then
            DataPECaller.ReadXmlSchema(AppPath & "\UserS.xml")
            DataPECaller.ReadXml(wFichier)
        Else
            ' Built only when a file is missing: four data columns plus IdContact, an
            ' auto-increment Int32, so each added row gets the next key.
            DataPECaller.Tables.Add("Contact")
            With DataPECaller.Tables("Contact")
                .Columns.Add("NomAffiche", GetType(String))
                .Columns.Add("NumDefault", GetType(String))
                .Columns.Add("Photo", GetType(String))
                .Columns.Add("IdOutlook", GetType(Long))
                Dim wColumn As New DataColumn
                wColumn.DataType = Type.GetType("System.Int32")
                wColumn.AutoIncrement = True
                wColumn.ColumnName = "IdContact"
                .Columns.Add(wColumn)
            End With
            DataPECaller.WriteXmlSchema(AppPath & "\UserS.xml")
            If File.Exists(wFichier) Then DataPECaller.ReadXml(wFichier)
            EnregistrerData()
        End If
    End Sub

    Public Sub EnregistrerData()

        Dim wFichier As String

        wFichier = AppPath & "\User.xml"
        DataPECaller.WriteXml(wFichier)
    End Sub

    Public Sub AjouterContact(ByVal LeContact As ModOutlook.ValContact)

        ' A lookup by IdOutlook with no match sets no field, so an empty NomAffiche means the
        ' contact is new. It is then added with "*" for an empty name or photo; otherwise
        ' ModifContact updates the row whose IdContact matches LeContact.IdContact. Either way the
        ' file is saved.
        If RetrouveContactByOutlook(LeContact.IdOutlook).NomAffiche = "" Then
            If LeContact.NomAffiche = "" Then LeContact.NomAffiche = "*"
            If LeContact.Photo = "" Then LeContact.Photo = "*"
            Dim wRow As DataRow = DataPECaller.Tables("Contact").NewRow
            With LeContact
                wRow("NomAffiche") = .NomAffiche
                wRow("Photo") = .Photo
                wRow("IdOutlook") = .IdOutlook
            End With
            DataPECaller.Tables("Contact").Rows.Add(wRow)
        Else
            ModifContact(LeContact)
        End If
        EnregistrerData()
    End Sub

    Public Function RetrouveContact(ByVal Id As Integer) As ModOutlook.ValContact

        Dim wTable As New DataTable
        Dim wFilter As String
        Dim wSelect() As DataRow
        Dim wCompte As Integer

        ' Format with an empty format gives the plain number, so Id 12 gives the filter IdContact
        ' = 12. The first matching row is read, as wCompte stays 0.
        wFilter = "IdContact = " & Format(Id, "")
        wTable = DataPECaller.Tables("Contact")
        wSelect = wTable.Select(wFilter, "")

        If wSelect.GetUpperBound(0) > -1 Then
            With RetrouveContact
                .NomAffiche = wSelect(wCompte)("NomAffiche")
                .Photo = wSelect(wCompte)("Photo")
                .IdOutlook = wSelect(wCompte)("IdOutlook")
                .IdContact = wSelect(wCompte)("IdContact")
            End With
        End If
    End Function

    Public Function RetrouveContactByOutlook(ByVal Id As Integer) As ModOutlook.ValContact

        Dim wTable As New DataTable
        Dim wFilter As String
        Dim wSelect() As DataRow
        Dim wCompte As Integer

        wFilter = "IdOutlook = " & Format(Id, "")
        wTable = DataPECaller.Tables("Contact")
        wSelect = wTable.Select(wFilter, "")

        If wSelect.GetUpperBound(0) > -1 Then
            With RetrouveContactByOutlook
                .NomAffiche = wSelect(wCompte)("NomAffiche")
                .Photo = wSelect(wCompte)("Photo")
                .IdOutlook = wSelect(wCompte)("IdOutlook")
                .IdContact = wSelect(wCompte)("IdContact")
            End With
        End If
    End Function

    ''' <summary>
    ''' Updates the first row with LeContact.IdContact in memory only; saving is up to the caller,
    ''' as AjouterContact does.
    ''' </summary>
    Public Sub ModifContact(ByVal LeContact As ModOutlook.ValContact)

        Dim wTable As New DataTable
        Dim wFilter As String
        Dim wSelect() As DataRow
        Dim wCompte As Integer

        wFilter = "IdContact = " & Format(LeContact.IdContact, "")
        wTable = DataPECaller.Tables("Contact")
        wSelect = wTable.Select(wFilter, "")

        If wSelect.GetUpperBound(0) > -1 Then
            With LeContact
                wSelect(wCompte)("NomAffiche") = .NomAffiche
                wSelect(wCompte)("Photo") = .Photo
                wSelect(wCompte)("IdOutlook") = .IdOutlook
            End With
        End If
    End Sub

    Public Function EffaceContact(ByVal Id As Long) As Boolean

        Dim wTable As New DataTable
        Dim wFilter As String
        Dim wSelect() As DataRow
        Dim wCompte As Integer

        ' Deletes the first row with this IdOutlook and returns True only if one matched; the file
        ' is not written here.
        wFilter = "IdOutlook = " & Format(Id, "")
        wTable = DataPECaller.Tables("Contact")
        wSelect = wTable.Select(wFilter, "")

        If wSelect.GetUpperBound(0) > -1 Then wSelect(wCompte).Delete()
        Return wSelect.GetUpperBound(0) > -1
    End Function
End Module
