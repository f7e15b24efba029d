' Runs the real Installer as installutil does (a Context with the parameters, then Install)
' against the stand-ins that stubs/start.sh starts; tests/run.sh runs them under Xvfb.
<TestFixture> Public Class InstallerTests
    ''' <summary>
    ''' Registry root for the application-server keys; SetUp and the tests append Name, or the
    ''' machine name plus -SQL, to it.
    ''' </summary>
    Private Const Services = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\"
    Private ReadOnly RunFolder As String = Path.GetFullPath("run")
    Private ReadOnly WebConfig As String = Path.Combine(Path.GetDirectoryName(GetType(Global.Installer.Installer).Assembly.Location), "web.config")
    Private ReadOnly Login As String = Environment.MachineName & "\ASPNET"
    ''' <summary>
    ''' Shared and read only on the first SetUp, before any test changes the file, so every later
    ''' SetUp can restore web.config even after FailsWithoutWebConfig deleted it.
    ''' </summary>
    Private Shared Pristine As String
    ''' <summary>
    ''' The running test's method name, used as database, company, service and queue name so tests
    ''' do not see each other's data.
    ''' </summary>
    Private Name As String

    <SetUp> Public Sub SetUp()
        If Pristine Is Nothing Then Pristine = File.ReadAllText(WebConfig)
        File.WriteAllText(WebConfig, Pristine)
        Name = TestContext.CurrentContext.Test.Name
        File.Create(Database(Name & " NAV")).Close()
        ' Makes the application server named Name findable; tests passing NASName=none rely on no
        ' key existing for none.
        Registry.SetValue(Services & Name, "ImagePath", "nas.exe")
    End Sub

    Private Sub Install(ByVal ParamArray changes() As String)
        Dim installer As New Global.Installer.Installer With {.Context = New InstallContext()}
        For Each pair In {"dbname=" & Name, "CompanyName=" & Name, "BaseCurrencyCode=EUR", "WebServices=http://localhost/" & Name, _
                          "ServerName=localhost", "DatabaseName=" & Name & " NAV", "NASName=" & Name}.Concat(changes)
            installer.Context.Parameters(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        installer.Install(New Hashtable)
    End Sub

    Private Function Database(ByVal db As String) As String
        Return Path.Combine(RunFolder, "databases", db & ".db")
    End Function

    ' Reads the SQL Server stand-in's file for a database with the sqlite3 command.
    Private Function Query(ByVal db As String, ByVal sql As String) As String
        ' Path and SQL are each wrapped in double quotes, so the SQL passed here uses only single
        ' quotes and brackets; several rows come back as separate lines, which the single-value
        ' assertions would not match.
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", """" & Database(db) & """ """ & sql & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim result = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Return result
    End Function

    ''' <summary>
    ''' Lines in answers.log, or 0 before it exists; tests compare the count before and after one
    ''' install.
    ''' </summary>
    Private Function Answered() As Integer
        Dim log = Path.Combine(RunFolder, "answers.log")
        Return If(File.Exists(log), File.ReadAllLines(log).Length, 0)
    End Function

    Private Function Setting(ByVal section As String, ByVal attribute As String, ByVal name As String) As String
        Dim xml = XDocument.Load(WebConfig)
        ' Picks the add element whose first attribute, whatever its name, equals name; Single
        ' throws when none or several match.
        Return xml.Root.Element(section).Elements("add").Single(Function(e) e.Attributes().First().Value = name).Attribute(attribute).Value
    End Function

    Private Function QueueFile(ByVal number As Integer) As String
        Return Path.Combine(RunFolder, "queues", "private%24%5C" & Name.ToLowerInvariant() & "%20" & number & ".queue")
    End Function

    Private Function Queue(ByVal number As Integer) As String()
        Return File.ReadAllLines(QueueFile(number))
    End Function

    <Test> Public Sub CreatesTheDatabaseWithItsScriptsAndGrants()
        Install()
        Assert.That(Query(Name, "SELECT [Description] FROM [Item Category]"), [Is].EqualTo("All Items"))
        Assert.That(Query(Name, "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sys%'"), [Is].EqualTo("9"))
        Assert.That(Query("master", "SELECT name FROM syslogins"), [Is].EqualTo(Login))
        Assert.That(Query(Name, "SELECT role || ' ' || member FROM sysrolemembers"), [Is].EqualTo("db_owner " & Login))
    End Sub

    <Test> Public Sub SetsTheFourAppSettings()
        Install()
        Assert.That(Setting("appSettings", "value", "ConnectionString"), Does.Contain("Initial Catalog=" & Name & ";"))
        Assert.That(Setting("appSettings", "value", "NavisionWebServices.Service"), [Is].EqualTo("http://localhost/" & Name))
        Assert.That(Setting("appSettings", "value", "NavisionCompany"), [Is].EqualTo(Name))
        Assert.That(Setting("appSettings", "value", "BaseCurrencyCode"), [Is].EqualTo("EUR"))
    End Sub

    <Test> Public Sub SetsTheTwoConnectionStrings()
        Install("ServerName=127.0.0.1")
        Assert.That(Setting("connectionStrings", "connectionString", "ServerName"), [Is].EqualTo("127.0.0.1"))
        Assert.That(Setting("connectionStrings", "connectionString", "DatabaseName"), [Is].EqualTo(Name & " NAV"))
    End Sub

    <Test> Public Sub CreatesTheTwoQueues()
        Install()
        Dim settings = {"Permission." & Login & "=FullControl", "Authenticate=False", "UseJournalQueue=True"}
        ' Both queues share the permission and flags; only queue 2 gets the correlation-id read
        ' filter.
        Assert.That(Queue(1), [Is].SupersetOf(settings).And.Contains("Label=.\private$\" & Name & " 1").And.No.Contains("ReadFilter.CorrelationId=True"))
        Assert.That(Queue(2), [Is].SupersetOf(settings).And.Contains("Label=.\private$\" & Name & " 2").And.Contains("ReadFilter.CorrelationId=True"))
    End Sub

    <Test> Public Sub LeavesQueuesThatExist()
        Install()
        File.WriteAllLines(QueueFile(2), {"Path=.\private$\" & Name & " 2", "Label=kept"})
        ' A new dbname keeps the second CREATE DATABASE from failing with 1801; the exact
        ' comparison shows the kept file gained and lost no line.
        Install("dbname=" & Name & " again")
        Assert.That(Queue(2), [Is].EqualTo({"Path=.\private$\" & Name & " 2", "Label=kept"}))
    End Sub

    <Test> Public Sub SetsTheApplicationServersFiveValues()
        Install()
        For Each pair In {"STARTUPPARAMETER=WEBSERVICES", "COMPANY=" & Name, "DATABASE=" & Name & " NAV", "SERVERNAME=localhost", "NETTYPE=tcp"}
            Assert.That(Registry.GetValue(Services & Name, pair.Split("="c)(0), Nothing), [Is].EqualTo(pair.Split("="c)(1)))
        Next
    End Sub

    <Test> Public Sub FallsBackToTheMachinesSqlApplicationServer()
        Registry.SetValue(Services & Environment.MachineName & "-SQL", "ImagePath", "nas.exe")
        Try
            Install("NASName=none")
            Assert.That(Registry.GetValue(Services & Environment.MachineName & "-SQL", "COMPANY", Nothing), [Is].EqualTo(Name))
        Finally
            ' Removed even on failure, since FailsWhenTheApplicationServerCannotBeFound needs the
            ' machine's -SQL key to be absent.
            Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\" & Environment.MachineName & "-SQL")
        End Try
    End Sub

    <Test> Public Sub FailsWhenTheApplicationServerCannotBeFound()
        Dim ex = Assert.Throws(Of InstallException)(Sub() Install("NASName=none"))
        Assert.That(ex.Message, [Is].EqualTo("The Navision Application Server none cannot be found"))
    End Sub

    <Test> Public Sub GrantsAccessOnTheNamedServer()
        Install()
        Assert.That(Query(Name & " NAV", "SELECT role || ' ' || member FROM sysrolemembers"), [Is].EqualTo("db_owner " & Login))
    End Sub

    <Test> Public Sub AFailingGrantWarnsAndTheInstallGoesOn()
        Dim before = Answered()
        Install("DatabaseName=" & Name)
        Assert.That(Answered(), [Is].EqualTo(before + 1))
        Assert.That(Registry.GetValue(Services & Name, "DATABASE", Nothing), [Is].EqualTo(Name))
    End Sub

    <Test> Public Sub AFailingScriptIsShownAndThrownOn()
        Install()
        Dim before = Answered()
        Dim ex = Assert.Throws(Of SqlClient.SqlException)(Sub() Install("CompanyName=other"))
        Assert.That(ex.Message, Does.Contain("Database '" & Name & "' already exists"))
        Assert.That(Answered(), [Is].EqualTo(before + 1))
    End Sub

    <Test> Public Sub FailsWithoutWebConfig()
        File.Delete(WebConfig)
        Assert.That(Assert.Throws(Of InstallException)(Sub() Install()).Message, [Is].EqualTo("Missing web.config file"))
    End Sub

    <Test> Public Sub FailsWhenWebConfigLacksTheKeys()
        File.WriteAllText(WebConfig, "<configuration><appSettings /><connectionStrings /></configuration>")
        Assert.That(Assert.Throws(Of InstallException)(Sub() Install()).Message, [Is].EqualTo("Config file did not contain a ServerName section"))
    End Sub
End Class
