' Replacement of the server's mailbox options.
Imports System.Collections.Specialized
Imports System.Xml

Namespace CylaTia.Administration
    Partial Public Class Mailbox
        Public Postoffice As String = ""
        Public MailboxName As String = ""

        Public Function GetMailboxOptionsValues(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sFormat As String) As String
            Throw New NotImplementedException("C: mailbox options")
        End Function

        Public Shared Function SetOptions(ByVal oDocument As XmlDocument, ByVal sPostoffice As String, ByVal sMailbox As String) As Boolean
            Throw New NotImplementedException("C: mailbox options")
        End Function

        Public Shared Function SetOptions(ByVal oForm As NameValueCollection, ByVal sPostoffice As String, ByVal sMailbox As String) As Boolean
            Throw New NotImplementedException("C: mailbox options")
        End Function

        Public Shared Function UnlockMailbox(ByRef sValue As String, ByVal sPostoffice As String, ByVal sMailbox As String) As Long
            Throw New NotImplementedException("C: unlock mailbox")
        End Function

    End Class

    Public Class AddressMap
        Public SourceAddress As String = ""
        Public DestinationAddress As String = ""
        Public Status As Integer

        Public Shared Function GetMailboxAddressMaps(ByVal sMailbox As String, ByVal sPostoffice As String) As List(Of AddressMap)
            Throw New NotImplementedException("C: address maps")
        End Function
    End Class

    Public Class MailboxActivityReport
        Public Postoffice As String = ""
        Public Mailbox As String = ""

        Public Sub PopulateData(ByVal oTable As DataTable, ByVal sFilter As String, ByVal iDayIndex As Integer)
            Throw New NotImplementedException("C: mailbox activity")
        End Sub
    End Class
End Namespace
