' Replacement of the server's configuration module: folders from the registry, access defaults and rights.
Namespace CylaTia.Administration
    Public Module modConfig
        Public Function GetProductVersion(ByVal sMachine As String) As Long
            Return CylaTia.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Product Version", 0)
        End Function

        Public Function GetMailConfigDirectory(ByVal sMachine As String) As String
            Return CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Config Directory", "")
        End Function

        ''' <summary>The folder of a service's logs of one kind, under the Logging Directory: for example Logs\SMTP\Activity.</summary>
        Public Function GetLoggingDirectory(ByVal sService As String, ByVal sKind As String) As String
            Return CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Logging Directory", "") & "\" & sService & "\" & sKind
        End Function

        Public Sub SetDefaultAccessAuthorization(ByVal iValue As Integer, ByVal sScheme As String, ByVal sHandler As String)
            Throw New NotImplementedException("H: access lists")
        End Sub

        Public Function GetDefaultAccessAuthorization(ByVal sScheme As String, ByVal sHandler As String) As Integer
            Throw New NotImplementedException("H: access lists")
        End Function

        Public Sub SetPOPDefaultAccessAuthorization(ByVal iValue As Integer, ByVal sHandler As String)
            Throw New NotImplementedException("H: access lists")
        End Sub

        Public Function GetPOPDefaultAccessAuthorization(ByVal sHandler As String) As Integer
            Throw New NotImplementedException("H: access lists")
        End Function

        Public Function GetRight(ByVal sScheme As String) As Integer
            Throw New NotImplementedException("H: access lists")
        End Function
    End Module

    Public Module modLibrary
        Public Function GetApplicationDirectory() As String
            Return CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Application Directory", "")
        End Function
    End Module
End Namespace
