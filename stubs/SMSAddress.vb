' Replacement of the server's SMS address maps (address -> phone number) per postoffice, kept in
' the SMSAddresses table (Postoffice, Address, Number, Source, Destination): mail sent to the
' source address goes out as SMS to the destination number.
Namespace CylaTia
    Public Class SMSAddress
        Public Address As String = ""
        Public Number As String = ""
        Public Source As String = ""
        Public Destination As String = ""

        Private Shared Function LoadMaps() As DataTable
            Return DataStore.LoadTable("SMSAddresses", "Postoffice", "Address", "Number", "Source", "Destination")
        End Function

        Private Shared Function IsSame(ByVal oValue As Object, ByVal sValue As String) As Boolean
            Return String.Equals(CStr(oValue), sValue, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The postoffice's map of sAddress to sNumber, or Nothing.</summary>
        Private Shared Function FindMap(ByVal oTable As DataTable, ByVal sPostoffice As String, ByVal sAddress As String, ByVal sNumber As String) As DataRow
            For Each oRow As DataRow In oTable.Rows
                If IsSame(oRow("Postoffice"), sPostoffice) AndAlso IsSame(oRow("Address"), sAddress) AndAlso CStr(oRow("Number")) = sNumber Then Return oRow
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The postoffice's maps whose address or number holds sFilter: Address, Number. A scope
        ''' of "Address" or "Number" searches that column only.
        ''' </summary>
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sScope As String, ByVal sFilter As String) As DataView
            Dim oResult As New DataTable("SMSAddresses")
            oResult.Columns.Add("Address", GetType(String))
            oResult.Columns.Add("Number", GetType(String))
            For Each oRow As DataRow In LoadMaps().Rows
                If Not IsSame(oRow("Postoffice"), sPostoffice) Then Continue For
                Dim bMatch As Boolean = String.IsNullOrEmpty(sFilter)
                If Not bMatch And Not IsSame(sScope, "Number") Then bMatch = CStr(oRow("Address")).IndexOf(sFilter, StringComparison.OrdinalIgnoreCase) >= 0
                If Not bMatch And Not IsSame(sScope, "Address") Then bMatch = CStr(oRow("Number")).Contains(sFilter)
                If bMatch Then oResult.Rows.Add(oRow("Address"), oRow("Number"))
            Next
            Return oResult.DefaultView
        End Function

        ''' <summary>Fills this map from the postoffice's map of Address to sNumber; 1 when found, 0 otherwise.</summary>
        Public Function GetSMSAddressDetails(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Integer
            Dim oRow As DataRow = FindMap(LoadMaps(), sPostoffice, Address, sNumber)
            If oRow Is Nothing Then Return 0
            Address = oRow("Address")
            Number = oRow("Number")
            Source = oRow("Source")
            Destination = oRow("Destination")
            Return 1
        End Function

        ''' <summary>True when the postoffice maps sAddress to any number.</summary>
        Public Function SMSAddressExists(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sAddress As String) As Boolean
            For Each oRow As DataRow In LoadMaps().Rows
                If IsSame(oRow("Postoffice"), sPostoffice) AndAlso IsSame(oRow("Address"), sAddress) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Maps Address to sNumber in the postoffice; 1 when made.</summary>
        Public Function CreateSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Long
            If String.IsNullOrEmpty(Address) Or String.IsNullOrEmpty(sNumber) Then Return 0
            Dim oTable As DataTable = LoadMaps()
            Number = sNumber
            Source = Address
            Destination = sNumber
            oTable.Rows.Add(sPostoffice, Address, Number, Source, Destination)
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Changes the map of sOldAddress to sOldNumber into Address (when given) to sNewNumber; 1 when changed.</summary>
        Public Function EditSMSAddressDetails(ByVal sPostoffice As String, ByVal sOldAddress As String, ByVal sOldNumber As String, ByVal sMachine As String, ByVal sNewNumber As String) As Long
            Dim oTable As DataTable = LoadMaps()
            Dim oRow As DataRow = FindMap(oTable, sPostoffice, sOldAddress, sOldNumber)
            If oRow Is Nothing Or String.IsNullOrEmpty(sNewNumber) Then Return 0
            If Not String.IsNullOrEmpty(Address) Then oRow("Address") = Address
            oRow("Number") = sNewNumber
            oRow("Source") = oRow("Address")
            oRow("Destination") = sNewNumber
            DataStore.SaveTable(oTable)
            Return 1
        End Function

        ''' <summary>Removes the postoffice's map of Address to Number; 1 when removed.</summary>
        Public Function RemoveSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String) As Long
            Dim oTable As DataTable = LoadMaps()
            Dim oRow As DataRow = FindMap(oTable, sPostoffice, Address, Number)
            If oRow Is Nothing Then Return 0
            oTable.Rows.Remove(oRow)
            DataStore.SaveTable(oTable)
            Return 1
        End Function
    End Class
End Namespace
