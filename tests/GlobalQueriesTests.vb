Imports Xunit
Imports HelpersAutoprov
Imports HelpersObnorelPublic

''' <summary>Needs the MariaDB database that .ci/run (or the README) sets up.</summary>
Public Class GlobalQueriesTests
    Inherits TestBase

    ''' <summary>
    ''' This must match the MariaDB database and account the tests use. ConnectionThatCannotLogIn
    ''' builds a bad login from it by replacing the password.
    ''' </summary>
    Private Const ConnectionString As String = "Server=localhost;Database=ninja_autoprov;User ID=autoprov;Password=autoprov"

    ''' <summary>
    ''' Before each test, this saves the connection, starts the application, then empties all six
    ''' tables and inserts exactly two rows into each; the counts asserted below rely on that.
    ''' </summary>
    Public Sub New()
        SaveConnection(ConnectionString)
        Application.InitApplication()
        ' The DELETE statements run before the INSERTs, so rows left by earlier tests never raise
        ' the counts.
        SQL2.GetDataSet(App("AppDbConnections")(0), "DELETE FROM brands; DELETE FROM models; DELETE FROM profiles; DELETE FROM profile_params; DELETE FROM phones; DELETE FROM phone_polls;
            INSERT INTO brands VALUES (1, 'BrandA', 'salt1'), (2, 'BrandB', 'salt2');
            INSERT INTO models VALUES (1, 1, 'T46'), (2, 2, 'D785');
            INSERT INTO profiles VALUES (1, 'office'), (2, 'lobby');
            INSERT INTO profile_params VALUES (1, 1, 'ring', 'a'), (2, 2, 'ring', 'b');
            INSERT INTO phones VALUES (1, '00:15:65:00:00:01', 1, 1), (2, '00:04:13:00:00:02', 2, 2);
            INSERT INTO phone_polls VALUES (1, 3, NOW()), (2, 4, NOW());")
    End Sub

    <Fact>
    Public Sub PollData_OneTableForEachTableOfTheSchema()
        ' GetPollData names result set i after tables(i), so the names must come out in the same
        ' order as its query.
        Application.SetApplicationGlobalVariable("Application_PollData", True)
        Dim ds As DataSet = App("Application_PollData")
        Assert.Equal({"brands", "models", "profiles", "profile_params", "phones", "phone_polls"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.All(ds.Tables.Cast(Of DataTable), Sub(t) Assert.Equal(2, t.Rows.Count))
    End Sub

    <Fact>
    Public Sub PollData_WithFewerThanSixTablesIsReplacedWithoutReload()
        ' A stored DataSet with only one table is expected to be replaced by the full six, even
        ' though reload is False.
        Dim fewer As New DataSet
        fewer.Tables.Add(New DataTable("brands"))
        App("Application_PollData") = fewer
        Application.SetApplicationGlobalVariable("Application_PollData", False)
        Assert.Equal(6, CType(App("Application_PollData"), DataSet).Tables.Count)
    End Sub

    <Theory>
    <InlineData("Application_BrandParamSalts", "param_salt", "salt1", "salt2")>
    <InlineData("Application_Profiles", "name", "lobby", "office")>
    Public Sub BrandParamSaltsAndProfiles_AllRows(ByVal name As String, ByVal column As String, ByVal first As String, ByVal second As String)
        ' Each table holds two rows. The values are sorted before comparing because the SELECT has
        ' no ORDER BY.
        Application.SetApplicationGlobalVariable(name, True)
        Dim dt As DataTable = App(name)
        Assert.Equal({first, second}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(column)).OrderBy(Function(v) v))
    End Sub

    <Fact>
    Public Sub ConnectionThatCannotLogIn_IsLoggedNotThrown()
        ' This saves the same connection with a wrong password. The forced SetDbConnections
        ' replaces the list already in state, so the next query fails at login.
        SaveConnection(ConnectionString.Replace("Password=autoprov", "Password=wrong"))
        Application.SetDbConnections(App, True)
        Application.SetApplicationGlobalVariable("Application_Profiles", True)

        ' The login failure is logged rather than thrown, and the entry stays empty.
        Assert.Null(App("Application_Profiles"))
        Assert.Contains("Application(Application_Profiles). Error: ", IO.File.ReadAllText(LogPath))
    End Sub
End Class
