' Replacement of the server's .SYS value tables: rows of named string properties in a file of the
' config folder (modConfig.GetMailConfigDirectory). The file is plain text: one "NAME=value" line
' per property, a blank line between rows. Property names ignore case. An open table is a handle
' into a Shared dictionary until it is closed; a file not written yet opens as an empty table.
Namespace CylaTia.Administration
    Public Class ValueTable
        Private Class OpenTable
            Public sPath As String
            Public oRows As New List(Of Dictionary(Of String, String))
            Public iRow As Integer = -1
        End Class

        Private Shared ReadOnly oTables As New Dictionary(Of IntPtr, OpenTable)
        Private Shared iLastHandle As Integer = 0

        Private Shared Function GetTable(ByVal hTable As IntPtr) As OpenTable
            SyncLock oTables
                If oTables.ContainsKey(hTable) Then Return oTables(hTable)
            End SyncLock
            Return Nothing
        End Function

        Private Shared Function CurrentRow(ByVal hTable As IntPtr) As Dictionary(Of String, String)
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing OrElse oTable.iRow < 0 OrElse oTable.iRow >= oTable.oRows.Count Then Return Nothing
            Return oTable.oRows(oTable.iRow)
        End Function

        ''' <summary>1, with a handle, when the config folder's file sName (a leading "\" allowed) could be read.</summary>
        Public Shared Function ValueTable_OpenConfigFile(ByVal sName As String, ByRef hTable As IntPtr) As Long
            Dim oTable As New OpenTable
            oTable.sPath = Path.Combine(modConfig.GetMailConfigDirectory(""), sName.TrimStart("\"c, "/"c))
            Try
                Dim oRow As Dictionary(Of String, String) = Nothing
                If File.Exists(oTable.sPath) Then
                    For Each sLine As String In File.ReadAllLines(oTable.sPath)
                        Dim iEquals As Integer = sLine.IndexOf("="c)
                        If iEquals <= 0 Then
                            oRow = Nothing
                            Continue For
                        End If
                        If oRow Is Nothing Then
                            oRow = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            oTable.oRows.Add(oRow)
                        End If
                        oRow(sLine.Substring(0, iEquals)) = sLine.Substring(iEquals + 1)
                    Next
                End If
            Catch ex As Exception
                Return 0
            End Try
            SyncLock oTables
                iLastHandle += 1
                hTable = New IntPtr(iLastHandle)
                oTables(hTable) = oTable
            End SyncLock
            Return 1
        End Function

        Public Shared Function ValueTable_FindFirstRow(ByVal hTable As IntPtr) As Long
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing Then Return 0
            oTable.iRow = 0
            Return If(oTable.oRows.Count > 0, 1, 0)
        End Function

        Public Shared Function ValueTable_FindNextRow(ByVal hTable As IntPtr) As Long
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing Then Return 0
            oTable.iRow += 1
            Return If(oTable.iRow < oTable.oRows.Count, 1, 0)
        End Function

        ''' <summary>1, making it the current row, when a row holds sValue (any case) under sProperty.</summary>
        Public Shared Function ValueTable_SetRowByPropValue(ByVal sProperty As String, ByVal sValue As String, ByVal hTable As IntPtr) As Long
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing Then Return 0
            For i As Integer = 0 To oTable.oRows.Count - 1
                If oTable.oRows(i).ContainsKey(sProperty) AndAlso String.Equals(oTable.oRows(i)(sProperty), sValue, StringComparison.OrdinalIgnoreCase) Then
                    oTable.iRow = i
                    Return 1
                End If
            Next
            Return 0
        End Function

        Public Shared Function ValueTable_GetStringProperty(ByVal sProperty As String, ByRef sValue As String, ByVal bFlag As Boolean, ByVal hTable As IntPtr) As Long
            Dim oRow As Dictionary(Of String, String) = CurrentRow(hTable)
            If oRow Is Nothing OrElse Not oRow.ContainsKey(sProperty) Then Return 0
            sValue = oRow(sProperty)
            Return 1
        End Function

        Public Shared Function ValueTable_SetStringProperty(ByVal sProperty As String, ByVal sValue As String, ByVal hTable As IntPtr) As Long
            Dim oRow As Dictionary(Of String, String) = CurrentRow(hTable)
            If oRow Is Nothing Then Return 0
            oRow(sProperty) = Replace(Replace(If(sValue, ""), vbCr, ""), vbLf, "")
            Return 1
        End Function

        ''' <summary>Adds an empty row and makes it the current one.</summary>
        Public Shared Function ValueTable_AddRow(ByVal hTable As IntPtr) As Long
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing Then Return 0
            oTable.oRows.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            oTable.iRow = oTable.oRows.Count - 1
            Return 1
        End Function

        Public Shared Function ValueTable_Save(ByVal hTable As IntPtr) As Long
            Dim oTable As OpenTable = GetTable(hTable)
            If oTable Is Nothing Then Return 0
            Dim oText As New System.Text.StringBuilder
            For Each oRow As Dictionary(Of String, String) In oTable.oRows
                For Each oPair As KeyValuePair(Of String, String) In oRow
                    oText.Append(oPair.Key & "=" & oPair.Value & vbLf)
                Next
                oText.Append(vbLf)
            Next
            File.WriteAllText(oTable.sPath, oText.ToString())
            Return 1
        End Function

        ''' <summary>Lets the handle go; Free after Close does nothing more.</summary>
        Public Shared Function ValueTable_Close(ByVal hTable As IntPtr) As Long
            SyncLock oTables
                Return If(oTables.Remove(hTable), 1, 0)
            End SyncLock
        End Function

        Public Shared Function ValueTable_Free(ByVal hTable As IntPtr) As Long
            Return ValueTable_Close(hTable)
        End Function
    End Class
End Namespace
