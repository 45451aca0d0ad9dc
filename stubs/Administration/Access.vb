' Replacement of the server's SMTP and POP access lists (greylist exceptions, blocked addresses, the IP
' block list, the RELAY, SMTP and POP IP lists), kept in the data folder's table "AccessLists" (List, Item,
' Permission); and of the postoffices' footers (annotations), kept as files in each postoffice's folder.
Imports System.Text.RegularExpressions

Namespace CylaTia.Administration
    Public Class ExtendedStatusResult
        Public Description As String = ""
    End Class

    Public Class SMTPAccess
        ''' <summary>The entries of one list (RELAY, SMTP, POP, GREYLIST, BLOCKEDADDRESS, IPBLOCK).</summary>
        Friend Shared Function ListItems(ByVal sList As String) As List(Of String)
            Return (From oRow As DataRow In LoadLists().Rows Where oRow("List") = sList Select CStr(oRow("Item"))).ToList
        End Function

        Private Shared Function LoadLists() As DataTable
            Return DataStore.LoadTable("AccessLists", "List", "Item", "Permission")
        End Function

        ''' <summary>An IP address, or a network as address/prefix length.</summary>
        Friend Shared Function IsIPItem(ByVal sItem As String) As Boolean
            Dim asParts() As String = sItem.Split("/"c)
            Dim oAddress As System.Net.IPAddress = Nothing
            If asParts.Length > 2 OrElse Not System.Net.IPAddress.TryParse(asParts(0), oAddress) Then Return False
            Return asParts.Length = 1 OrElse (Regex.IsMatch(asParts(1), "^\d{1,3}$") AndAlso CInt(asParts(1)) <= If(oAddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork, 32, 128))
        End Function

        ''' <summary>Adds the items not yet listed; False when an item is refused (not an IP item).</summary>
        Friend Shared Function AddItems(ByVal sList As String, ByVal asItems() As String, ByVal iPermission As Integer) As Boolean
            Dim oTable As DataTable = LoadLists()
            Dim bResult As Boolean = True
            For Each sItem As String In asItems
                sItem = (sItem & "").Trim
                If sList <> "BLOCKEDADDRESS" AndAlso Not IsIPItem(sItem) Then
                    bResult = False
                ElseIf oTable.Select("List = '" & sList & "' AND Item = '" & sItem.Replace("'", "''") & "'").Length = 0 Then
                    oTable.Rows.Add(sList, sItem, CStr(iPermission))
                End If
            Next
            DataStore.SaveTable(oTable)
            Return bResult
        End Function

        ''' <summary>Removes the items; False when one of them was not listed.</summary>
        Friend Shared Function RemoveItems(ByVal sList As String, ByVal asItems() As String) As Boolean
            Dim oTable As DataTable = LoadLists()
            Dim bResult As Boolean = True
            For Each sItem As String In If(asItems, New String() {})
                Dim aoRows() As DataRow = oTable.Select("List = '" & sList & "' AND Item = '" & (sItem & "").Trim.Replace("'", "''") & "'")
                If aoRows.Length = 0 Then bResult = False
                For Each oRow As DataRow In aoRows
                    oTable.Rows.Remove(oRow)
                Next
            Next
            DataStore.SaveTable(oTable)
            Return bResult
        End Function

        Public Shared Function AddIPToGreylistExceptions(ByVal sItem As String) As Boolean
            Return AddItems("GREYLIST", {sItem}, 1)
        End Function
        Public Shared Function RemoveIPFromGreylistExceptions(ByVal sItem As String) As Boolean
            Return RemoveItems("GREYLIST", {sItem})
        End Function

        ''' <summary>Blocks a sender: user@domain, @domain or *@domain; anything else is refused with its reason.</summary>
        Public Shared Function AddSMTPBlockedAddress(ByVal sItem As String, ByVal sMachine As String, ByRef oStatus As ExtendedStatusResult) As Boolean
            sItem = (sItem & "").Trim
            If Not Regex.IsMatch(sItem, "^(\*|[^@\s,*]+)?@[A-Za-z0-9-]+(\.[A-Za-z0-9-]+)+$") Then
                oStatus.Description = "Not a valid address to block: " & sItem
                Return False
            End If
            Return AddItems("BLOCKEDADDRESS", {sItem}, 0)
        End Function
        Public Shared Function DeleteSMTPBlockedAddress(ByVal sItem As String, ByVal sMachine As String) As Boolean
            Return RemoveItems("BLOCKEDADDRESS", {sItem})
        End Function

        ''' <summary>The block list is filled by the SMTP service itself; the site only removes from it.</summary>
        Public Shared Function RemoveIPFromBlockList(ByVal sItem As String) As Boolean
            Return RemoveItems("IPBLOCK", {sItem})
        End Function

        Public Shared Function AddAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Return AddItems(modConfig.RightList(iRight), asItems, iPermission)
        End Function
        Public Shared Function RemoveAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Return RemoveItems(modConfig.RightList(iRight), asItems)
        End Function
    End Class

    Public Class POPAccess
        Public Shared Function AddAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Return SMTPAccess.AddItems(modConfig.RightList(iRight), asItems, iPermission)
        End Function
        Public Shared Function RemoveAccessList(ByVal asItems() As String, ByVal iRight As Integer, ByVal iPermission As Integer, ByVal sMachine As String) As Boolean
            Return SMTPAccess.RemoveItems(modConfig.RightList(iRight), asItems)
        End Function
    End Class

    ''' <summary>A postoffice's annotations (FOOTER.TXT, FOOTER.HTM) are files in its folder under the Mail Root;
    ''' a switched-off one is kept under its name with a leading underscore.</summary>
    Public Class Annotation
        Private Shared Function AnnotationPath(ByVal sPostoffice As String, ByVal sName As String) As String
            Dim sFolder As String = Path.Combine(CylaTia.RegistryAccess.ReadValue("SOFTWARE\CylaTia\CylaTia", "Mail Root", ""), sPostoffice)
            System.IO.Directory.CreateDirectory(sFolder)
            Return Path.Combine(sFolder, sName)
        End Function

        Public Shared Function AnnotationIsEnabled(ByVal sPostoffice As String, ByVal sName As String) As Boolean
            Return File.Exists(AnnotationPath(sPostoffice, sName))
        End Function
        Public Shared Function GetAnnotation(ByVal sPostoffice As String, ByVal sName As String) As String
            If Not File.Exists(AnnotationPath(sPostoffice, sName)) Then Return ""
            Return File.ReadAllText(AnnotationPath(sPostoffice, sName))
        End Function
        Public Shared Sub SaveAnnotation(ByVal sPostoffice As String, ByVal sName As String, ByVal sText As String)
            File.WriteAllText(AnnotationPath(sPostoffice, sName), sText)
        End Sub
        ''' <summary>The underscored copy becomes the live one, unless a live one was just saved.</summary>
        Public Shared Sub EnableAnnotation(ByVal sPostoffice As String, ByVal sName As String)
            Dim sOff As String = AnnotationPath(sPostoffice, "_" & sName)
            If Not File.Exists(sOff) Then Return
            If File.Exists(AnnotationPath(sPostoffice, sName)) Then File.Delete(sOff) Else File.Move(sOff, AnnotationPath(sPostoffice, sName))
        End Sub
        Public Shared Sub DisableAnnotation(ByVal sPostoffice As String, ByVal sName As String)
            Dim sOn As String = AnnotationPath(sPostoffice, sName)
            If Not File.Exists(sOn) Then Return
            If File.Exists(AnnotationPath(sPostoffice, "_" & sName)) Then File.Delete(AnnotationPath(sPostoffice, "_" & sName))
            File.Move(sOn, AnnotationPath(sPostoffice, "_" & sName))
        End Sub
    End Class
End Namespace

' Stand-in for the web server's bindings (host headers) of the web applications, kept in the data folder's
' table "WebBindings" (Application, HostName, IPAddress, Port), and each host header's site settings, kept in
' the table "WebSites" (Header, Postoffice, Skin, Base, Language).
Namespace CylaTia.Administration.Web
    Public Class WebApplication
        Public Class BindingDetails
            Public iPort As Integer
            Public sHostName As String = ""
            Public sIPAddress As String = ""
        End Class

        Public Class Settings
            Private Shared Function LoadBindings() As DataTable
                Return DataStore.LoadTable("WebBindings", "Application", "HostName", "IPAddress", "Port")
            End Function

            ''' <summary>The rows bound to this IP address, port and host name (any application).</summary>
            Private Shared Function FindBinding(ByVal oTable As DataTable, ByVal oBinding As BindingDetails) As DataRow()
                Return (From oRow As DataRow In oTable.Rows Where oRow("Port") = CStr(oBinding.iPort) AndAlso
                        String.Equals(oRow("HostName"), oBinding.sHostName & "", StringComparison.OrdinalIgnoreCase) AndAlso oRow("IPAddress") = oBinding.sIPAddress & "").ToArray
            End Function

            ''' <summary>1 when bound; 0 for a port out of range or a binding already in use.</summary>
            Public Shared Function AddSiteHeader(ByVal sApplication As String, ByVal oBinding As BindingDetails) As Long
                Dim oTable As DataTable = LoadBindings()
                If oBinding.iPort < 1 Or oBinding.iPort > 65535 OrElse FindBinding(oTable, oBinding).Length > 0 Then Return 0
                oTable.Rows.Add(sApplication, oBinding.sHostName & "", oBinding.sIPAddress & "", CStr(oBinding.iPort))
                DataStore.SaveTable(oTable)
                Return 1
            End Function

            Public Shared Function RemoveSiteHeader(ByVal sApplication As String, ByVal oBinding As BindingDetails) As Long
                Dim oTable As DataTable = LoadBindings()
                Dim aoRows() As DataRow = FindBinding(oTable, oBinding).Where(Function(o) o("Application") = sApplication).ToArray
                If aoRows.Length = 0 Then Return 0
                oTable.Rows.Remove(aoRows(0))
                DataStore.SaveTable(oTable)
                Return 1
            End Function

            Public Shared Function UpdateSiteHeader(ByVal sApplication As String, ByVal oOldBinding As BindingDetails, ByVal oNewBinding As BindingDetails) As Long
                Dim oTable As DataTable = LoadBindings()
                Dim aoRows() As DataRow = FindBinding(oTable, oOldBinding).Where(Function(o) o("Application") = sApplication).ToArray
                If aoRows.Length = 0 OrElse oNewBinding.iPort < 1 Or oNewBinding.iPort > 65535 Then Return 0
                If FindBinding(oTable, oNewBinding).Any(Function(o) o IsNot aoRows(0)) Then Return 0
                aoRows(0)("HostName") = oNewBinding.sHostName & ""
                aoRows(0)("IPAddress") = oNewBinding.sIPAddress & ""
                aoRows(0)("Port") = CStr(oNewBinding.iPort)
                DataStore.SaveTable(oTable)
                Return 1
            End Function

            ''' <summary>Sets one site setting of the host header sHeader (":hostname:").</summary>
            Private Shared Function UpdateSite(ByVal sHeader As String, ByVal sColumn As String, ByVal sValue As String) As Long
                Dim oTable As DataTable = DataStore.LoadTable("WebSites", "Header", "Postoffice", "Skin", "Base", "Language")
                Dim oRow As DataRow = oTable.Rows.Cast(Of DataRow).FirstOrDefault(Function(o) String.Equals(o("Header"), sHeader, StringComparison.OrdinalIgnoreCase))
                If oRow Is Nothing Then oRow = oTable.Rows.Add(sHeader, "", "", "", "")
                oRow(sColumn) = sValue & ""
                DataStore.SaveTable(oTable)
                Return 1
            End Function

            Public Shared Function UpdateSitePostoffice(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Return UpdateSite(sHeader, "Postoffice", sValue)
            End Function
            Public Shared Function UpdateSiteSkin(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Return UpdateSite(sHeader, "Skin", sValue)
            End Function
            Public Shared Function UpdateSiteBase(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Return UpdateSite(sHeader, "Base", sValue)
            End Function
            Public Shared Function UpdateSiteLanguage(ByVal sHeader As String, ByVal sValue As String, ByVal sHost As String) As Long
                Return UpdateSite(sHeader, "Language", sValue)
            End Function
        End Class
    End Class
End Namespace
