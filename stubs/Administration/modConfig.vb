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

        ''' <summary>The default access of the RELAY and SMTP IP lists: 1 allows, 0 denies the addresses not listed.
        ''' A value other than 0 or 1 is not stored.</summary>
        Public Sub SetDefaultAccessAuthorization(ByVal iValue As Integer, ByVal sScheme As String, ByVal sHandler As String)
            Settings.SetValue(If(sScheme = "RELAY", "smtpRelayAccess", "smtpIPAccess"), CStr(iValue))
        End Sub

        Public Function GetDefaultAccessAuthorization(ByVal sScheme As String, ByVal sHandler As String) As Integer
            Return CInt(Settings.GetValue(If(sScheme = "RELAY", "smtpRelayAccess", "smtpIPAccess")))
        End Function

        Public Sub SetPOPDefaultAccessAuthorization(ByVal iValue As Integer, ByVal sHandler As String)
            Settings.SetValue("popIPAccess", CStr(iValue))
        End Sub

        Public Function GetPOPDefaultAccessAuthorization(ByVal sHandler As String) As Integer
            Return CInt(Settings.GetValue("popIPAccess"))
        End Function

        Private ReadOnly asRightLists() As String = {"", "RELAY", "SMTP", "POP"}

        ''' <summary>The right (access list) of a scheme: RELAY 1, SMTP 2, POP 3; 0 for none.</summary>
        Public Function GetRight(ByVal sScheme As String) As Integer
            Return Math.Max(0, Array.IndexOf(asRightLists, UCase(sScheme)))
        End Function

        Friend Function RightList(ByVal iRight As Integer) As String
            Return asRightLists(iRight)
        End Function
    End Module

    Public Module modLibrary
        Public Function GetApplicationDirectory() As String
            Return CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Application Directory", "")
        End Function
    End Module
End Namespace
