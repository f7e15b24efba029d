' Runs as a setup installer that first builds the storefront database and then rewrites the site's
' configuration, in that order. AddDBTable creates the database on the local SQL Server through
' master, runs twelve embedded scripts in sequence, then grants the machine's ASPNET account a
' login and db_owner membership. ModifyWebConfig finds web.config beside the installer assembly
' and sets four appSettings values. All SQL goes through ExecuteSql, which reuses one shared
' connection field. Inputs come from the install context parameters dbname, CompanyName,
' BaseCurrencyCode and WebServices.
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Messaging
<RunInstaller(True)> Partial Public Class Installer
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'UserInstall overrides the Dispose method to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Shared by every ExecuteSql call, which resets its connection string, opens it and closes
    ''' it again, so two calls must not run at once.
    ''' </summary>
    Private masterConnection As New SqlConnection

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub


    ''' <summary>
    ''' Builds the resource name by prefixing the assembly's simple name, so "sql1.txt" in an
    ''' assembly named Installer becomes "Installer.sql1.txt", and returns the whole text. If no
    ''' such resource exists, the stream is Nothing and the StreamReader constructor throws. Any
    ''' error is shown in a message box and then rethrown.
    ''' </summary>
    Private Function GetSql(ByVal Name As String) As String
        Dim sourceStream As Stream
        Dim textStreamReader As StreamReader
        Dim strSql As String

        Try
            Dim source As Assembly
            source = Assembly.GetExecutingAssembly()

            sourceStream = source.GetManifestResourceStream(source.GetName.Name + "." + Name)

            textStreamReader = New StreamReader(sourceStream)
            strSql = textStreamReader.ReadToEnd()
            textStreamReader.Close()
        Catch ex As Exception
            MsgBox("In GetSQL: " + ex.Message)
            Throw ex
        End Try
        Return strSql
    End Function

    Private Sub ExecuteSql(ByVal DatabaseName As String, ByVal Sql As String)
        Dim oSqlCommand As New SqlClient.SqlCommand(Sql, masterConnection)

        ' Uses Windows authentication against the local default instance.
        masterConnection.ConnectionString = "server=localhost;Trusted_Connection=true"

        oSqlCommand.Connection.Open()
        Try
            ' Switches to the target database so the script runs there; callers pass "master" for
            ' database creation and login grants.
            oSqlCommand.Connection.ChangeDatabase(DatabaseName)

            oSqlCommand.ExecuteNonQuery()

        Finally
            oSqlCommand.Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The database must exist before the scripts run, and sql1 through sql12 run strictly in
    ''' that order. A failure in the first block is reported and rethrown, which stops the
    ''' install. A failure in the permission block only shows a warning.
    ''' </summary>
    Protected Sub AddDBTable(ByVal strDBName As String)
        ' Single quotes in the machine name are doubled to keep the SQL literal intact; for
        ' example, machine WEB01 yields the login WEB01\ASPNET.
        Dim GrantAspSQL = "DECLARE @username sysname " & _
            "SELECT @username = '" & System.Environment.MachineName.Replace("'", "''") & "\ASPNET' " & _
            "EXEC sp_grantlogin @username"
        Dim MakeDbOwnerSQL = "DECLARE @username sysname " & _
            "SELECT @username = '" & System.Environment.MachineName.Replace("'", "''") & "\ASPNET' " & _
            "EXEC sp_grantdbaccess @username " & _
            "EXEC sp_addrolemember N'db_owner', @username"

        Try
            ' Closing brackets in the name are doubled for the bracketed identifier, so My]Db
            ' becomes [My]]Db].
            ExecuteSql("master", "CREATE DATABASE [" & strDBName.Replace("]", "]]") & "]")
            ExecuteSql(strDBName, GetSql("sql1.txt"))
            ExecuteSql(strDBName, GetSql("sql2.txt"))
            ExecuteSql(strDBName, GetSql("sql3.txt"))
            ExecuteSql(strDBName, GetSql("sql4.txt"))
            ExecuteSql(strDBName, GetSql("sql5.txt"))
            ExecuteSql(strDBName, GetSql("sql6.txt"))
            ExecuteSql(strDBName, GetSql("sql7.txt"))
            ExecuteSql(strDBName, GetSql("sql8.txt"))
            ExecuteSql(strDBName, GetSql("sql9.txt"))
            ExecuteSql(strDBName, GetSql("sql10.txt"))
            ExecuteSql(strDBName, GetSql("sql11.txt"))
            ExecuteSql(strDBName, GetSql("sql12.txt"))
        Catch ex As Exception
            MsgBox("In exception handler: " + ex.Message)
            Throw ex
        End Try

        ' Errors here are swallowed after the message, so the install still goes on to update
        ' the configuration.
        Try
            ' Grant the ASPNET account access to the NAV database
            ExecuteSql("master", GrantAspSQL)
            ExecuteSql(strDBName, MakeDbOwnerSQL)

        Catch ex As Exception
            MsgBox("After install, please check that the " & System.Environment.MachineName & "\ASPNET account has access to the NAV database")

        End Try

    End Sub

    Protected Sub ModifyWebConfig(ByVal strCompanyName As String, ByVal strBaseCurrencyCode As String, ByVal strWebServices As String, ByVal strDBName As String)
        Dim asm As Assembly = Assembly.GetExecutingAssembly
        ' Expects web.config to sit in the same folder as the installer DLL.
        Dim fiCfg As New FileInfo(asm.Location.Replace("Installer.dll", "web.config"))

        If Not fiCfg.Exists Then
            Throw New InstallException("Missing web.config file")
        End If

        Dim xd As New XmlDocument
        ' With no resolver, loading does not fetch external resources such as DTDs.
        xd.XmlResolver = Nothing
        xd.Load(fiCfg.FullName)

        Dim xkey As XmlNode

        Dim fFound As Boolean = False
        ' Only "add" elements directly under configuration/appSettings are examined. fFound is
        ' set when any one of the four keys matches, not only when all of them do.
        For Each xkey In xd("configuration")("appSettings")
            If xkey.Name = "add" Then
                If xkey.Attributes.GetNamedItem("key").Value = "ConnectionString" Then
                    ' Only the placeholder database name inside the existing connection string
                    ' is replaced with dbname; the rest of the string is kept.
                    xkey.Attributes.GetNamedItem("value").Value = xkey.Attributes.GetNamedItem("value").Value.Replace("NAV Web Front (4-0)", strDBName)
                    fFound = True
                End If
                If xkey.Attributes.GetNamedItem("key").Value = "NavisionWebServices.Service" Then
                    xkey.Attributes.GetNamedItem("value").Value = strWebServices
                    fFound = True
                End If
                If xkey.Attributes.GetNamedItem("key").Value = "NavisionCompany" Then
                    xkey.Attributes.GetNamedItem("value").Value = strCompanyName
                    fFound = True
                End If
                If xkey.Attributes.GetNamedItem("key").Value = "BaseCurrencyCode" Then
                    xkey.Attributes.GetNamedItem("value").Value = strBaseCurrencyCode
                    fFound = True
                End If
            End If
        Next

        ' Thrown only when none of the four keys appeared; in that case the file is not saved.
        If Not fFound Then
            Throw New InstallException("Config file did not contain a ServerName section")
        End If

        xd.Save(fiCfg.FullName)
    End Sub

    Private Sub ExecuteSql(ByVal ServerName As String, ByVal DatabaseName As String, ByVal Sql As String)
        Dim command As SqlCommand = New SqlCommand(Sql, masterConnection)
        ' The command already holds this connection, so setting the string here is enough.
        ' Trusted_Connection logs in as the Windows account running the installer.
        masterConnection.ConnectionString = "server=" + ServerName + ";" + _
                    "Trusted_Connection=true"
        command.Connection.Open()
        Try
            command.Connection.ChangeDatabase(DatabaseName)
            command.ExecuteNonQuery()
        Finally
            command.Connection.Close()
        End Try
    End Sub

    Protected Sub AddDBSecurity(ByVal strServerName As String, ByVal strDBName As String)
        Dim Sql As String, Sql2 As String
        ' Machine names go inside a T-SQL string literal, so each apostrophe is doubled to
        ' keep the literal intact.
        Dim strMachineName As String = Environment.MachineName.Replace("'", "''")
        Sql = "DECLARE @username sysname " & _
          "SELECT @username = '" & strMachineName & "\ASPNET' " & _
          "EXEC sp_grantlogin @username"
        Sql2 = "DECLARE @username sysname " & _
          "SELECT @username = '" & strMachineName & "\ASPNET' " & _
          "EXEC sp_grantdbaccess @username " & _
          "EXEC sp_addrolemember N'db_owner', @username"
        ' The login must be created in master before the database user can be mapped to it.
        ' Any failure in either step only shows a message, so the install still completes.
        Try
            Me.ExecuteSql(strServerName, "master", Sql)
            Me.ExecuteSql(strServerName, strDBName, Sql2)
        Catch ex As Exception
            MsgBox("After install, please check that the " & Environment.MachineName & "\ASPNET account has access to the NAV database")
        End Try
    End Sub

    Protected Sub SpecifyNASParameter(ByVal strNASName As String, ByVal strServerName As String, ByVal strDatabaseName As String, ByVal strCompanyName As String)
        Const c_regAppComponent As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\"
        Dim regNASService As String
        Dim regNASServiceOld As String = c_regAppComponent & Environment.MachineName & "-SQL"

        regNASService = c_regAppComponent & strNASName
        Try
            ' If no service is registered under the given name, this falls back to the machine
            ' name plus "-SQL", e.g. WEB01 gives WEB01-SQL.
            If If(Registry.GetValue(regNASService, "ImagePath", "#ERR"), "#ERR") = "#ERR" Then
                regNASService = regNASServiceOld
            End If
            If If(Registry.GetValue(regNASService, "ImagePath", "#ERR"), "#ERR") = "#ERR" Then
                Throw New InstallException("The Navision Application Server " & strNASName & " cannot be found")
            End If
        Catch
            Throw New InstallException("The Navision Application Server " & strNASName & " cannot be found")
        End Try

        ' These values are written only after a service key with an ImagePath was found.
        Registry.SetValue(regNASService, "STARTUPPARAMETER", "WEBSERVICES", RegistryValueKind.String)
        Registry.SetValue(regNASService, "COMPANY", strCompanyName, RegistryValueKind.String)
        Registry.SetValue(regNASService, "DATABASE", strDatabaseName, RegistryValueKind.String)
        Registry.SetValue(regNASService, "SERVERNAME", strServerName, RegistryValueKind.String)
        Registry.SetValue(regNASService, "NETTYPE", "tcp", RegistryValueKind.String)
    End Sub

    'Method that installs the message queues
    Protected Sub CreateMSMQ(ByVal strCompanyName As String)
        Dim strEndUserRequestQueueName As String
        Dim strEndUserResponseQueueName As String
        Dim EndUserRequestQueue As MessageQueue
        Dim EndUserResponseQueue As MessageQueue
        ' Queue 1 carries requests and queue 2 responses. For company "Acme" they are
        ' .\private$\Acme 1 and .\private$\Acme 2.
        strEndUserRequestQueueName = ".\private$\" & strCompanyName & " 1"
        strEndUserResponseQueueName = ".\private$\" & strCompanyName & " 2"
        EndUserRequestQueue = New MessageQueue(strEndUserRequestQueueName)
        EndUserResponseQueue = New MessageQueue(strEndUserResponseQueueName)

        'Create Response Queues
        If Not MessageQueue.Exists(strEndUserResponseQueueName) Then
            ' Permissions and properties are set only when the queue is newly created. An
            ' existing queue keeps its current settings.
            MessageQueue.Create(strEndUserResponseQueueName)
            EndUserResponseQueue.SetPermissions(Environment.MachineName & "\ASPNET", _
            MessageQueueAccessRights.FullControl)
            EndUserResponseQueue.Label = strEndUserResponseQueueName
            EndUserResponseQueue.Authenticate = False
            EndUserResponseQueue.MessageReadPropertyFilter.CorrelationId = True
            EndUserResponseQueue.UseJournalQueue = True
        End If

        'Create Request Queues
        If Not MessageQueue.Exists(strEndUserRequestQueueName) Then
            MessageQueue.Create(strEndUserRequestQueueName)
            EndUserRequestQueue.SetPermissions(Environment.MachineName & "\ASPNET", _
            MessageQueueAccessRights.FullControl)
            EndUserRequestQueue.Label = strEndUserRequestQueueName
            EndUserRequestQueue.Authenticate = False
            EndUserRequestQueue.UseJournalQueue = True
        End If
    End Sub

    Protected Sub ModifyWebConfig(ByVal strServerName As String, ByVal strDatabaseName As String)

        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        ' web.config is expected in the same folder as Installer.dll.
        Dim fiCfg As FileInfo = New FileInfo(asm.Location.Replace("Installer.dll", "web.config"))
        If Not fiCfg.Exists Then
            Throw New InstallException("Missing web.config file")
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument
        ' With no resolver, the load fetches no external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(fiCfg.FullName)

        Dim node As XmlNode
        Dim bFoundServerName As Boolean = False
        For Each node In xmlDoc("configuration")("connectionStrings")
            If node.Name = "add" Then
                If node.Attributes.GetNamedItem("name").Value = "ServerName" Then
                    ' These entries hold bare names in connectionString, not full connection
                    ' strings.
                    node.Attributes.GetNamedItem("connectionString").Value = strServerName
                    bFoundServerName = True
                End If
                If node.Attributes.GetNamedItem("name").Value = "DatabaseName" Then
                    node.Attributes.GetNamedItem("connectionString").Value = strDatabaseName
                    ' Either entry sets the flag, so the check below fails only when neither
                    ' ServerName nor DatabaseName is present.
                    bFoundServerName = True
                End If
            End If
        Next
        If Not bFoundServerName Then
            Throw New InstallException("Config file did not contain a ServerName section")
        End If
        xmlDoc.Save(fiCfg.FullName)

    End Sub

    ''' <summary>
    ''' A missing context parameter comes through as Nothing.
    ''' </summary>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        AddDBTable(Me.Context.Parameters("dbname"))

        ModifyWebConfig( _
            Me.Context.Parameters("CompanyName"), _
            Me.Context.Parameters("BaseCurrencyCode"), _
            Me.Context.Parameters("WebServices"), _
            Me.Context.Parameters("dbname") _
            )
        ' Parameters come from the install context. A parameter that was not supplied arrives
        ' as Nothing. The database grant runs last, and its failure does not stop the install.
        CreateMSMQ(Me.Context.Parameters("CompanyName"))
        ModifyWebConfig(Me.Context.Parameters("ServerName"), Me.Context.Parameters("DatabaseName"))
        SpecifyNASParameter(Me.Context.Parameters("NASName"), Me.Context.Parameters("ServerName"), Me.Context.Parameters("DatabaseName"), Me.Context.Parameters("CompanyName"))
        AddDBSecurity(Context.Parameters("ServerName"), Context.Parameters("DatabaseName"))

    End Sub

End Class
