' Replacement of the server's .SYS value tables: rows of named string properties in the config folder.
Namespace CylaTia.Administration
    Public Class ValueTable
        Public Shared Function ValueTable_OpenConfigFile(ByVal sName As String, ByRef hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_FindFirstRow(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_FindNextRow(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_SetRowByPropValue(ByVal sProperty As String, ByVal sValue As String, ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_GetStringProperty(ByVal sProperty As String, ByRef sValue As String, ByVal bFlag As Boolean, ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_SetStringProperty(ByVal sProperty As String, ByVal sValue As String, ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_AddRow(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_Save(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_Close(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
        Public Shared Function ValueTable_Free(ByVal hTable As IntPtr) As Long
            Throw New NotImplementedException("D: value tables")
        End Function
    End Class
End Namespace
