' Replacement of the server's registry access: the values live in the data folder's Registry table.
Namespace CylaTia
    Public Class RegistryAccess
        Public Function GetRegistryString(ByVal sKey As String, ByVal sValueName As String) As String
            Return ReadValue(sKey, sValueName, "")
        End Function

        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String, ByVal sMachine As String) As String
            Return ReadValue(sKey, sValueName, sDefault)
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sValueName As String, ByVal lDefault As Long) As Long
            Dim sValue As String = ReadValue(sKey, sValueName, Nothing)
            If sValue Is Nothing OrElse Not IsNumeric(sValue) Then Return lDefault
            Return CLng(sValue)
        End Function

        Friend Shared Function ReadValue(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String) As String
            For Each oRow As DataRow In DataStore.LoadTable("Registry", "Key", "Name", "Value").Rows
                If String.Equals(oRow("Key"), sKey, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(oRow("Name"), sValueName, StringComparison.OrdinalIgnoreCase) Then Return CStr(oRow("Value"))
            Next
            Return sDefault
        End Function
    End Class
End Namespace

Namespace CylaTia.Administration
    Public Class RegistryAccess
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String, ByVal sMachine As String) As String
            Return CylaTia.RegistryAccess.GetRegistryString(sKey, sValueName, sDefault, sMachine)
        End Function

        Public Shared Function GetRegistryLong(ByVal sKey As String, ByVal sValueName As String, ByVal lDefault As Long, ByVal sMachine As String) As Long
            Return CylaTia.RegistryAccess.GetRegistryLong(sKey, sValueName, lDefault)
        End Function
    End Class
End Namespace
