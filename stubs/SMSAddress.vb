' Replacement of the server's SMS address maps (address -> phone number) per postoffice.
Namespace CylaTia
    Public Class SMSAddress
        Public Address As String = ""
        Public Number As String = ""
        Public Source As String = ""
        Public Destination As String = ""

        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sScope As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function GetSMSAddressDetails(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Integer
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function SMSAddressExists(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sAddress As String) As Boolean
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function CreateSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function EditSMSAddressDetails(ByVal sPostoffice As String, ByVal sOldAddress As String, ByVal sOldNumber As String, ByVal sMachine As String, ByVal sNewNumber As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function RemoveSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
    End Class
End Namespace
