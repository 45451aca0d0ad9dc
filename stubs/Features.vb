' Replacement of the maker's feature and rights checks: per-postoffice limits are the postoffice's
' "WebAdmin-..." options (SystemOption), edition facts come from the registry.
Imports System.Web.SessionState
Imports CylaTia.Administration

Namespace CylaTia
    Public Class Features
        Friend Shared Function PostofficeOption(ByVal sPostoffice As String, ByVal sName As String, ByVal sDefault As String) As String
            Dim oOption As New SystemOption
            oOption.Scope = SystemOption.Options_Scope.Postoffice
            oOption.Query = sPostoffice
            oOption.ValueName = "WebAdmin-" & sName
            oOption.Value = sDefault
            oOption.GetOption()
            Return oOption.Value
        End Function

        Private Shared Function OptionIsOn(ByVal sPostoffice As String, ByVal sName As String) As Boolean
            Return PostofficeOption(sPostoffice, sName, "1").Trim = "1"
        End Function

        Private Shared Function OptionNumber(ByVal sPostoffice As String, ByVal sName As String, ByVal lDefault As Long) As Long
            Dim sValue As String = PostofficeOption(sPostoffice, sName, "")
            If IsNumeric(sValue) Then Return CLng(sValue)
            Return lDefault
        End Function

        Public Shared Function IsEnterpriseInstalled() As Boolean
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Enterprise Installed", 0) = 1
        End Function

        Public Shared Function UserIsADMIN(ByVal oSession As HttpSessionState) As Boolean
            Return UCase(CStr(oSession("AUTH_RIGHTS"))) = "ADMIN"
        End Function

        Public Shared Function UserIsSYSADMIN(ByVal oSession As HttpSessionState) As Boolean
            Return UCase(CStr(oSession("AUTH_RIGHTS"))) = "SYSADMIN"
        End Function

        ''' <summary>SYSADMIN reaches every postoffice (and all of them, named by none); anyone else only the postoffice of the session.</summary>
        Public Shared Function HasAccessToPostoffice(ByVal oSession As HttpSessionState, ByVal sPostoffice As String) As Boolean
            If UserIsSYSADMIN(oSession) Then Return True
            Return String.Equals(sPostoffice, CStr(oSession("AUTH_ACCOUNT")), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>0 means no maximum.</summary>
        Public Shared Function MaxMailboxes(ByVal sPostoffice As String) As Long
            Return OptionNumber(sPostoffice, "MaxMailboxes", 0)
        End Function

        Public Shared Function CanEditMailboxes(ByVal sPostoffice As String) As Boolean
            Return OptionIsOn(sPostoffice, "CanEditMailboxes")
        End Function

        ''' <summary>Editing allowed and the postoffice below its mailbox maximum (if any).</summary>
        Public Shared Function CanAddMailbox(ByVal sPostoffice As String) As Boolean
            If Not CanEditMailboxes(sPostoffice) Then Return False
            Dim lMax As Long = MaxMailboxes(sPostoffice)
            If lMax <= 0 Then Return True
            Return New Login().GetFilteredListDataView(sPostoffice, "", "Username").Count < lMax
        End Function

        Public Shared Function CanEditMailboxeSize(ByVal sPostoffice As String) As Boolean
            Return PostofficeOption(sPostoffice, "CanEditMailboxSize", "0").Trim = "1"
        End Function

        ''' <summary>In megabytes; 0 means no maximum.</summary>
        Public Shared Function MaxMailboxSize(ByVal sPostoffice As String) As Long
            Return OptionNumber(sPostoffice, "MaxMailboxSize", 0)
        End Function

        ''' <summary>The system's default quota in megabytes; -1 means unlimited.</summary>
        Public Shared Function GetDefaultMailboxQuota() As Long
            Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Default Mailbox Quota", -1)
        End Function

        Public Shared Function CanEditDomains(ByVal sPostoffice As String) As Boolean
            Return OptionIsOn(sPostoffice, "CanEditDomains")
        End Function

        Public Shared Function CanEditDirectoryEntries(ByVal sPostoffice As String) As Boolean
            Return OptionIsOn(sPostoffice, "CanEditDirectoryEntries")
        End Function

        Public Shared Function CanEditLists(ByVal sPostoffice As String) As Boolean
            Return OptionIsOn(sPostoffice, "CanEditLists")
        End Function

        ''' <summary>0 means no maximum.</summary>
        Public Shared Function MaxLists(ByVal sPostoffice As String) As Long
            Return OptionNumber(sPostoffice, "MaxLists", 0)
        End Function

        Public Shared Function CanAddList(ByVal sPostoffice As String) As Boolean
            If Not CanEditLists(sPostoffice) Then Return False
            Dim lMax As Long = MaxLists(sPostoffice)
            If lMax <= 0 Then Return True
            Return New List().GetFilteredListDataView(sPostoffice, "").Count < lMax
        End Function

        Public Shared Function CanEditCampaigns(ByVal sPostoffice As String) As Boolean
            Return OptionIsOn(sPostoffice, "CanEditCampaigns")
        End Function

        ''' <summary>A feature shows unless the session's postoffice has its WebAdmin-Feature-name option at 0.</summary>
        Public Shared Function FeatureIsAdvertised(ByVal sFeature As String, ByVal oSession As HttpSessionState) As Boolean
            If UserIsSYSADMIN(oSession) Then Return True
            Return OptionIsOn(CStr(oSession("AUTH_ACCOUNT")), "Feature-" & sFeature)
        End Function

        ''' <summary>1 when the service's kept state (the Services table) is running.</summary>
        Public Function GetServiceStatus(ByVal sServiceName As String, ByVal sMachineName As String) As Integer
            For Each oRow As DataRow In Service.LoadServices().Rows
                If String.Equals(oRow("ShortName"), sServiceName, StringComparison.OrdinalIgnoreCase) AndAlso oRow("Status") = "Running" Then Return 1
            Next
            Return 0
        End Function
    End Class
End Namespace
