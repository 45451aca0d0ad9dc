' Replacement of the maker's error texts for the codes the mailbox commands answer.
Namespace CylaTia
    Public Class Errors
        Public Sub New(ByVal sLanguage As String, ByVal sClient As String)
        End Sub

        Public Function GetError(ByVal lCode As Long) As String
            Throw New NotImplementedException("C: error texts")
        End Function
    End Class
End Namespace
