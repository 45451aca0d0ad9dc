' Replacement of the server's directory (address book) store.
Namespace CylaTia
    Partial Public Class Directory
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: directory")
        End Function
    End Class

    Public Class StoreLibrary
        Public Shared Function DirectoryEntry_Clear() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_ClearFilter() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_SetFilterProperty(ByVal sName As String, ByVal sValue As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_GetEntry() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function DirectoryEntry_Commit() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_FindClose() As Long
            Throw New NotImplementedException("D: directory")
        End Function
    End Class

    Public Module modDirectory
        Public Function VB_Directory_OpenEntry(ByVal sDli As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Function VB_DirectoryEntry_GetProperty(ByVal sMachine As String, ByVal sName As String) As String
            Throw New NotImplementedException("D: directory")
        End Function
        Public Function VB_DirectoryEntry_SetProperty(ByVal sMachine As String, ByVal sName As String, ByVal sValue As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
    End Module
End Namespace
