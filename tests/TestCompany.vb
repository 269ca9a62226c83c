Imports System.Configuration
Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test company database on the local PostgreSQL (made once as the role that stubs/create-company-db.sh makes),
''' the service's settings and the event log, which Mono keeps as files under the test output.
''' </summary>
Public Module TestCompany
    Private created As Boolean

    ''' <summary>Lays the company's rows anew, restores the settings and empties the event log.</summary>
    Public Sub Reset()
        If Not created Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eventlog"))
            Execute("postgres", "DROP DATABASE IF EXISTS ""SBO_TEST"" WITH (FORCE)")
            Execute("postgres", "CREATE DATABASE ""SBO_TEST""")
            Execute("SBO_TEST", ReadFile("company.sql") & ReadFile("Schema.sql"))
            created = True
        End If
        Execute("SBO_TEST", ReadFile("seed.sql"))
        For Each setting In {"SBOCompanyDBName=SBO_TEST", "DatabaseServerType=10", "DatabaseUserPassword=sboadmin", "Log=true", "timer=10000"}
            SetSetting(setting.Split("="c)(0), setting.Split("="c)(1))
        Next
        If Globals.oCompany IsNot Nothing Then Globals.oCompany.Disconnect()
        Globals.oCompany = Nothing
        If EventLog.Exists("Rentevio") Then EventLog.Delete("Rentevio")
    End Sub

    ''' <summary>
    ''' Changes a setting in memory for this test run. Mono builds ConfigurationManager.AppSettings anew on each read
    ''' from the configuration that it keeps loaded, and neither reloads it on RefreshSection, so that is where it goes.
    ''' </summary>
    Public Sub SetSetting(key As String, value As String)
        Const hidden = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static
        Dim system = GetType(ConfigurationManager).GetField("configSystem", hidden).GetValue(Nothing)
        Dim config As Configuration = system.GetType().GetProperty("Configuration", hidden).GetValue(system)
        config.AppSettings.Settings(key).Value = value
    End Sub

    Public Function Messages() As List(Of String)
        If Not EventLog.Exists("Rentevio") Then Return New List(Of String)
        Return New EventLog("Rentevio").Entries.Cast(Of EventLogEntry).Select(Function(e) e.Message).ToList()
    End Function

    ''' <summary>Runs SQL, with the values as @p0, @p1..., on a database of the test company's server; a query gives its first value.</summary>
    Public Function Execute(database As String, sql As String, ParamArray values As Object()) As Object
        Using connection As New NpgsqlConnection("Host=localhost;Username=sboadmin;Password=sboadmin;Database=" & database)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function ReadFile(name As String) As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
    End Function
End Module
