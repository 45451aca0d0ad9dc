' Stand-in for the licence server: it always refuses. No key, setting or date passes it.
Namespace CylaTia
    Public Class Licensing
        Public Enum ModuleID
            Module_WebAdmin = 10200
        End Enum

        ''' <summary>Always 0: no module or limit is licensed.</summary>
        Public Function GrantedLicense(ByVal lModule As Long) As Long
            Return 0
        End Function
    End Class

    Public Enum LimitType
        LIMIT_TYPE_SMSADDRESS_COUNT = 30
    End Enum

    Public Enum Options
        CYLATIA_LICENSED = 1
    End Enum
End Namespace
