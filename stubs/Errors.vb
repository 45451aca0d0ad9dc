' Replacement of the maker's error texts for the codes the mailbox commands answer.
Namespace CylaTia
    Public Class Errors
        Public Const ERROR_MAILBOXCREATE As Long = 101
        Public Const ERROR_MAILBOXEXISTS As Long = 102
        Public Const ERROR_INVALIDNAME As Long = 103
        Public Const ERROR_NOSUCHPOSTOFFICE As Long = 104

        Public Sub New(ByVal sLanguage As String, ByVal sClient As String)
        End Sub

        ''' <summary>The text of a code; "" for a code it does not know.</summary>
        Public Function GetError(ByVal lCode As Long) As String
            Select Case lCode
                Case ERROR_MAILBOXCREATE : Return "The mailbox could not be created."
                Case ERROR_MAILBOXEXISTS : Return "A mailbox of that name already exists."
                Case ERROR_INVALIDNAME : Return "The name is empty or holds characters that a name may not hold."
                Case ERROR_NOSUCHPOSTOFFICE : Return "There is no such postoffice."
            End Select
            Return ""
        End Function
    End Class
End Namespace
