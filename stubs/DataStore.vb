' Replacement of the mail server's storage: every table of the server (postoffices, logins,
' options, domains, ...) is a DataTable written as XML in one data folder. The folder comes from
' the appSettings entry "CylaTia.DataFolder" of the site's Web.config (relative to the site), or
' from the environment variable CYLATIA_DATA where start.sh or the test fixture sets it.
Imports System.Configuration
Imports System.Web.Hosting

Namespace CylaTia
    Friend Module DataStore
        Private ReadOnly oLock As New Object
        Private sDataFolder As String = Nothing

        Public Function DataFolder() As String
            SyncLock oLock
                If sDataFolder Is Nothing Then
                    Dim sFolder As String = Environment.GetEnvironmentVariable("CYLATIA_DATA")
                    If String.IsNullOrEmpty(sFolder) Then sFolder = ConfigurationManager.AppSettings("CylaTia.DataFolder")
                    If String.IsNullOrEmpty(sFolder) Then sFolder = "App_Data"
                    If Not Path.IsPathRooted(sFolder) Then sFolder = Path.Combine(SiteFolder(), sFolder)
                    System.IO.Directory.CreateDirectory(sFolder)
                    sDataFolder = sFolder
                    If Not File.Exists(TablePath("Logins")) Then Seed()
                End If
                Return sDataFolder
            End SyncLock
        End Function

        Public Function SiteFolder() As String
            If HostingEnvironment.IsHosted Then Return HostingEnvironment.ApplicationPhysicalPath
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Private Function TablePath(ByVal sName As String) As String
            Return Path.Combine(sDataFolder, sName & ".xml")
        End Function

        ''' <summary>Reads a table; a table never written yet comes back empty with the given (string) columns.</summary>
        Public Function LoadTable(ByVal sName As String, ByVal ParamArray asColumns() As String) As DataTable
            SyncLock oLock
                DataFolder()
                Dim oTable As New DataTable(sName)
                For Each sColumn As String In asColumns
                    oTable.Columns.Add(sColumn, GetType(String))
                Next
                If File.Exists(TablePath(sName)) Then oTable.ReadXml(TablePath(sName))
                Return oTable
            End SyncLock
        End Function

        Public Sub SaveTable(ByVal oTable As DataTable)
            SyncLock oLock
                DataFolder()
                oTable.WriteXml(TablePath(oTable.TableName), XmlWriteMode.WriteSchema)
            End SyncLock
        End Sub

        ''' <summary>What an installed server holds: its registry values, one postoffice and its SYSADMIN mailbox.</summary>
        Private Sub Seed()
            Dim sPassword As String = ConfigurationManager.AppSettings("CylaTia.SysadminPassword")
            If String.IsNullOrEmpty(sPassword) Then sPassword = "admin"
            Dim sPostoffice As String = "CylaTia"

            Dim oRegistry As New DataTable("Registry")
            oRegistry.Columns.Add("Key", GetType(String))
            oRegistry.Columns.Add("Name", GetType(String))
            oRegistry.Columns.Add("Value", GetType(String))
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Mail Root", Path.Combine(sDataFolder, "Mail"))
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Config Directory", Path.Combine(sDataFolder, "Config"))
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Logging Directory", Path.Combine(sDataFolder, "Logs"))
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Application Directory", Path.Combine(SiteFolder(), "bin"))
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Product Version", "10")
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia", "Enterprise Installed", "1")
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Status", "0")
            oRegistry.Rows.Add("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Domain Keys Status", "0")
            ' Registry values written into a fresh folder before its first use stand over the seeded ones.
            oRegistry.PrimaryKey = New DataColumn() {oRegistry.Columns("Key"), oRegistry.Columns("Name")}
            If File.Exists(TablePath("Registry")) Then oRegistry.Merge(LoadTable("Registry", "Key", "Name", "Value"))
            oRegistry.WriteXml(TablePath("Registry"), XmlWriteMode.WriteSchema)
            For Each sFolder As String In New String() {"Mail", "Config", "Logs"}
                System.IO.Directory.CreateDirectory(Path.Combine(sDataFolder, sFolder))
            Next
            System.IO.Directory.CreateDirectory(Path.Combine(sDataFolder, "Mail", sPostoffice))

            Dim oPostoffices As New DataTable("Postoffices")
            For Each sColumn As String In New String() {"Name", "Account", "Status"}
                oPostoffices.Columns.Add(sColumn, GetType(String))
            Next
            oPostoffices.Rows.Add(sPostoffice, sPostoffice, "1")
            oPostoffices.WriteXml(TablePath("Postoffices"), XmlWriteMode.WriteSchema)

            Dim oLogins As New DataTable("Logins")
            For Each sColumn As String In New String() {"Postoffice", "Username", "Password", "Rights", "Status", "Description", "TwoFactorKey"}
                oLogins.Columns.Add(sColumn, GetType(String))
            Next
            oLogins.Rows.Add(sPostoffice, "SYSADMIN", sPassword, "SYSADMIN", "1", "System Administrator", "")
            oLogins.WriteXml(TablePath("Logins"), XmlWriteMode.WriteSchema)
        End Sub
    End Module
End Namespace
