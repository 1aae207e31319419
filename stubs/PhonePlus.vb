' Stand-in for the device's call log (PhonePlus). The log is CallLog.xml beside the running
' program, newest call first:
' <CallLog><Call><Name/><Number/><StartTime/><EndTime/><CallType/></Call></CallLog>
' (CallType 2 = outgoing). No file means an empty log.
Imports System.IO

Namespace PhonePlus

    Public Class Phone

        Public Class CallLog
            Private Entries As New List(Of CallLogEntry)

            ''' <summary>
            ''' Reads the log as it stands now.
            ''' </summary>
            Public ReadOnly Property Count() As Integer
                Get
                    Entries.Clear()
                    Dim wFichier As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CallLog.xml")
                    If File.Exists(wFichier) Then
                        Dim wDoc As New Xml.XmlDocument
                        wDoc.Load(wFichier)
                        For Each wNoeud As Xml.XmlElement In wDoc.SelectNodes("/CallLog/Call")
                            Entries.Add(New CallLogEntry(wNoeud))
                        Next
                    End If
                    Return Entries.Count
                End Get
            End Property

            ''' <summary>
            ''' 0-based, newest first, as read by the last Count.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal Index As Integer) As CallLogEntry
                Get
                    Return Entries(Index)
                End Get
            End Property
        End Class

        Public Class CallLogEntry
            Public ReadOnly Name, Number As String
            Public ReadOnly StartTime, EndTime As Date
            Public ReadOnly CallType As Integer

            Friend Sub New(ByVal Noeud As Xml.XmlElement)
                Name = Noeud("Name")?.InnerText
                Number = Noeud("Number")?.InnerText
                If Noeud("StartTime") IsNot Nothing Then StartTime = Xml.XmlConvert.ToDateTime(Noeud("StartTime").InnerText, Xml.XmlDateTimeSerializationMode.Local)
                If Noeud("EndTime") IsNot Nothing Then EndTime = Xml.XmlConvert.ToDateTime(Noeud("EndTime").InnerText, Xml.XmlDateTimeSerializationMode.Local)
                If Noeud("CallType") IsNot Nothing Then CallType = CInt(Noeud("CallType").InnerText)
            End Sub
        End Class
    End Class
End Namespace
