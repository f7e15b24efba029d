Imports Microsoft.Win32
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Messaging
Imports System.Reflection
Imports System.Xml

<RunInstaller(True)> _
Public Class Installer
    Inherits System.Configuration.Install.Installer
#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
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

    Private masterConnection As SqlConnection = New SqlConnection()

    Private Sub ExecuteSql(ByVal ServerName As String, ByVal DatabaseName As String, ByVal Sql As String)
        Dim command As SqlCommand = New SqlCommand(Sql, masterConnection)
        ' The command already holds this connection, so setting the string here is enough.
        ' Trusted_Connection logs in as the Windows account running the installer.
        masterConnection.ConnectionString = "server=" + ServerName + ";" + _
                    "Trusted_Connection=true"
        command.Connection.Open()
        command.Connection.ChangeDatabase(DatabaseName)
        Try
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
            If Registry.GetValue(regNASService, "ImagePath", "#ERR") = "#ERR" Then
                regNASService = regNASServiceOld
            End If
            If Registry.GetValue(regNASService, "ImagePath", "#ERR") = "#ERR" Then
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

        Dim executionPath As Assembly = Assembly.GetExecutingAssembly()
        ' web.config is expected in the same folder as Installer.dll.
        Dim SourcePath As FileInfo = New FileInfo(executionPath.Location.Replace("Installer.dll", "web.config"))
        If Not SourcePath.Exists Then
            Throw New InstallException("Missing web.config file")
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument
        ' With no resolver, the load fetches no external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(SourcePath.FullName)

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
        xmlDoc.Save(SourcePath.FullName)

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        ' Parameters come from the install context. A parameter that was not supplied arrives
        ' as Nothing. The database grant runs last, and its failure does not stop the install.
        CreateMSMQ(Me.Context.Parameters("CompanyName"))
        ModifyWebConfig(Me.Context.Parameters("ServerName"), Me.Context.Parameters("DatabaseName"))
        SpecifyNASParameter(Me.Context.Parameters("NASName"), Me.Context.Parameters("ServerName"), Me.Context.Parameters("DatabaseName"), Me.Context.Parameters("CompanyName"))
        AddDBSecurity(Context.Parameters("ServerName"), Context.Parameters("DatabaseName"))
    End Sub

End Class
