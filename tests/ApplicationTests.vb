Imports Xunit
Imports HelpersAutoprov
Imports HelpersObnorelPublic

''' <summary>
''' Each test starts from TestBase's new request context, empty application state and no settings
''' file, so every value asserted here was put there by the calls under test.
''' </summary>
Public Class ApplicationTests
    Inherits TestBase

    <Fact>
    Public Sub InitApplication_PutsStartValuesIntoState()
        ' SaveConnection writes app_init "1" and one connection with id 3 and db_type 2; those
        ' numbers are what the assertions below check.
        SaveConnection("Server=a")
        ' Set to False first, so the True asserted below shows that InitApplication wrote the
        ' value rather than finding it already there.
        App("AppAllowCloseDbConnection") = False
        Application.InitApplication()

        Assert.IsType(Of NinjaTools.NinjaComTools)(App("Application_NinjaToolsHelper"))
        Assert.IsType(Of XLicense.Lic)(App("Application_License"))
        Assert.True(App("AppAllowCloseDbConnection"))
        Dim con As SQL2.DB_Connection = CType(App("AppDbConnections"), List(Of SQL2.DB_Connection)).Single()
        Assert.Equal({3, 2}, {con.id, con.db_type})
        Assert.Equal("Server=a", con.connection_string)
    End Sub

    <Fact>
    Public Sub SetDbConnections_ReloadsOnlyWhenAbsentOrForced()
        SaveConnection("Server=a")
        ' Nothing is in state yet, so even a non-forced call has to read the list from the
        ' settings file.
        Application.SetDbConnections(App, False)
        Dim first As Object = App("AppDbConnections")
        Assert.Single(first)

        ' The file now holds "Server=b". A non-forced call must keep the very same list object,
        ' and only the forced call picks up the new string.
        SaveConnection("Server=b")
        Application.SetDbConnections(App, False)
        Assert.Same(first, App("AppDbConnections"))
        Application.SetDbConnections(App, True)
        Assert.Equal("Server=b", App("AppDbConnections")(0).connection_string)
    End Sub

    <Fact>
    Public Sub GetApplicationGlobalVariable_BuildsAbsentValuesWithoutStoringThem()
        ' auto_backup "1" in the file gives True. The timers have no element, so the expected 0
        ' and 120 are defaults supplied by the getter.
        INI.SetValue(INI.VarTypes.auto_backup, "1")
        Assert.True(Application.GetApplicationGlobalVariable("Application_AutoBackup"))
        Assert.Equal(0, Application.GetApplicationGlobalVariable("Application_AutoBackupTimer"))
        Assert.Equal(120, Application.GetApplicationGlobalVariable("Application_PollCounterTimer"))
        Assert.IsType(Of NinjaTools.NinjaComTools)(Application.GetApplicationGlobalVariable("Application_NinjaToolsHelper"))
        Assert.IsType(Of XLicense.Lic)(Application.GetApplicationGlobalVariable("Application_License"))
        ' A name the getter does not know returns Nothing rather than throwing.
        Assert.Null(Application.GetApplicationGlobalVariable("Unknown"))

        ' Only the licence puts the tools helper into state; the values built are not stored.
        Assert.Equal({"Application_NinjaToolsHelper"}, App.AllKeys)
        ' Once a value is in state, the getter returns it instead of building a default, so 5
        ' comes back, not 120.
        App("Application_PollCounterTimer") = 5
        Assert.Equal(5, Application.GetApplicationGlobalVariable("Application_PollCounterTimer"))
    End Sub

    <Fact>
    Public Sub SetApplicationGlobalVariable_RefreshesWhenAbsentOrReloaded()
        ' Without reload, a value already in state is kept. With reload, it is rebuilt from the
        ' file default, so 5 becomes 120.
        App("Application_PollCounterTimer") = 5
        Application.SetApplicationGlobalVariable("Application_PollCounterTimer", False)
        Assert.Equal(5, App("Application_PollCounterTimer"))
        Application.SetApplicationGlobalVariable("Application_PollCounterTimer", True)
        Assert.Equal(120, App("Application_PollCounterTimer"))

        ' Each of these names is absent from state, so even a non-forced call fills it in.
        For Each name As String In {"Application_NinjaToolsHelper", "Application_License", "AppAllowCloseDbConnection", "Application_AutoBackup", "Application_AutoBackupTimer", "Application_Context"}
            Application.SetApplicationGlobalVariable(name, False)
        Next
        Assert.IsType(Of NinjaTools.NinjaComTools)(App("Application_NinjaToolsHelper"))
        Assert.IsType(Of XLicense.Lic)(App("Application_License"))
        Assert.True(App("AppAllowCloseDbConnection"))
        Assert.False(App("Application_AutoBackup"))
        Assert.Equal(0, App("Application_AutoBackupTimer"))
        ' The context stored is expected to be the same object that TestBase created for this
        ' test.
        Assert.Same(System.Web.HttpContext.Current, App("Application_Context"))
    End Sub

    <Fact>
    Public Sub SetApplicationGlobalVariable_ErrorIsLoggedNotThrown()
        ' This text cannot become a Boolean, so the refresh fails. The test expects the failure to
        ' be logged and the state entry to stay empty.
        INI.SetValue(INI.VarTypes.auto_backup, "not a boolean")
        Application.SetApplicationGlobalVariable("Application_AutoBackup", True)

        Assert.Null(App("Application_AutoBackup"))
        ' TestBase deletes LogPath before each test, so any matching text was written during this
        ' call.
        Assert.Contains("SetApplicationGlobalVariable: Application(Application_AutoBackup). Error: ", IO.File.ReadAllText(LogPath))
    End Sub
End Class
