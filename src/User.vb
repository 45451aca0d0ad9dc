''' <summary>
''' A new mailbox's details, as the new-mailbox wizard posts them.
''' </summary>
Public Class UserObject
    Public sUsername, sPostoffice, sPassword, sRights, sRedirectAddress, sDisplayName As String
    Public iUserEnabled As Integer
    Public bRedirectStatus, bHasQuota, bUnlimitedQuota, bAddToPublicDirectory As Boolean
    Public iQuotaSize As Integer
    Public oAddressMaps As List(Of String)

    Public Sub New(ByVal sUsername As String, ByVal sPostoffice As String, ByVal sPassword As String, ByVal sRights As String, ByVal iUserEnabled As Integer, ByVal bRedirectStatus As Boolean, ByVal sRedirectAddress As String, ByVal bHasQuota As Boolean, ByVal iQuotaSize As Integer, ByVal bUnlimitedQuota As Boolean, ByVal oAddressMaps As List(Of String), ByVal sDisplayName As String, ByVal bAddToPublicDirectory As Boolean)
        Me.sUsername = sUsername
        Me.sPostoffice = sPostoffice
        Me.sPassword = sPassword
        Me.sRights = sRights
        Me.iUserEnabled = iUserEnabled
        Me.bRedirectStatus = bRedirectStatus
        Me.sRedirectAddress = sRedirectAddress
        Me.bHasQuota = bHasQuota
        Me.iQuotaSize = iQuotaSize
        Me.bUnlimitedQuota = bUnlimitedQuota
        Me.oAddressMaps = oAddressMaps
        Me.sDisplayName = sDisplayName
        Me.bAddToPublicDirectory = bAddToPublicDirectory
    End Sub
End Class

''' <summary>
''' Creates and removes mailboxes: the login, the mail folder, the options (redirection, quota),
''' the address maps and the directory entry.
''' </summary>
Public Class User
    ''' <summary>
    ''' False for an empty name or one that cannot be a folder's name or an address's local part.
    ''' </summary>
    Public Shared Function IsValidName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) OrElse sName.StartsWith(".") Then Return False
        Return sName.IndexOfAny("@\/:*?""<>| ".ToCharArray()) < 0
    End Function

    ''' <summary>
    ''' 0 when the mailbox is made; otherwise an error code, with sError filled where a text is known.
    ''' </summary>
    Public Shared Function Create(ByVal oUser As UserObject, ByRef sError As String, ByVal sLanguage As String) As Long
        If Not IsValidName(oUser.sUsername) Then Return CylaTia.Errors.ERROR_INVALIDNAME
        If Not CylaTia.Administration.Postoffice.PostofficeExists(oUser.sPostoffice) Then Return CylaTia.Errors.ERROR_NOSUCHPOSTOFFICE
        If String.IsNullOrEmpty(oUser.sPassword) Then Return 20
        Dim sRights As String = UCase(oUser.sRights)
        If sRights = "" Then sRights = "USER"

        If Not CylaTia.Administration.Login.AddLogin(oUser.sUsername, oUser.sPostoffice, oUser.sPassword, sRights, oUser.iUserEnabled, oUser.sDisplayName) Then Return CylaTia.Errors.ERROR_MAILBOXEXISTS
        System.IO.Directory.CreateDirectory(CylaTia.Administration.Postoffice.MailFolder(oUser.sPostoffice, oUser.sUsername))

        Dim oOptions As New System.Collections.Specialized.NameValueCollection
        oOptions("RedirectStatus") = IIf(oUser.bRedirectStatus, "1", "0")
        oOptions("RedirectAddress") = If(oUser.sRedirectAddress, "")
        If Not oUser.bUnlimitedQuota And oUser.iQuotaSize > 0 Then
            oOptions("QuotaStatus") = "1"
            oOptions("QuotaSize") = CStr(oUser.iQuotaSize)
        End If
        CylaTia.Administration.Mailbox.SetOptions(oOptions, oUser.sPostoffice, oUser.sUsername)

        For Each sAddress As String In oUser.oAddressMaps
            CylaTia.Administration.AddressMap.AddMailboxAddressMap(oUser.sUsername, oUser.sPostoffice, sAddress)
        Next

        If oUser.bAddToPublicDirectory Then CylaTia.Directory.AddToDirectory(oUser.sPostoffice, oUser.sDisplayName, oUser.sUsername & "@" & oUser.sPostoffice)
        Return 0
    End Function

    ''' <summary>
    ''' 1 when the mailbox is removed, 0 when there is none.
    ''' </summary>
    Public Shared Function Remove(ByVal sUsername As String, ByVal sPostoffice As String) As Long
        If Not CylaTia.Administration.Login.RemoveLogin(sUsername, sPostoffice) Then Return 0
        CylaTia.Administration.Mailbox.RemoveOptions(sPostoffice, sUsername)
        CylaTia.Administration.AddressMap.RemoveMailboxAddressMaps(sUsername, sPostoffice)
        CylaTia.Directory.RemoveFromDirectory(sPostoffice, sUsername & "@" & sPostoffice)
        Dim sFolder As String = CylaTia.Administration.Postoffice.MailFolder(sPostoffice, sUsername)
        If System.IO.Directory.Exists(sFolder) Then System.IO.Directory.Delete(sFolder, True)
        Return 1
    End Function
End Class
