Imports System.Web
Imports Xunit
Imports HelpersAutoprov
Imports HelpersObnorelPublic

' Application state and the settings file are one per process: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Each test starts with a new request's context, empty application state and no settings file.</summary>
Public MustInherit Class TestBase
    Protected ReadOnly IniPath As String = INI.GetIniFilePath()
    Protected ReadOnly LogPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt")

    Shared Sub New()
        ' An ASP.NET host sets the application's virtual path; without it Mono's System.Web cannot read
        ' configuration, which XmlSerializer asks for once a context exists.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    Protected Sub New()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(IO.TextWriter.Null))
        App.Clear()
        For Each f As String In {IniPath, IniPath & ".bkp", LogPath}
            IO.File.Delete(f)
        Next
    End Sub

    Protected ReadOnly Property App As HttpApplicationState
        Get
            Return HttpContext.Current.Application
        End Get
    End Property

    ''' <summary>A settings file holding one DB connection of db_type 2.</summary>
    Protected Sub SaveConnection(ByVal connectionString As String)
        INI.SetValue(INI.VarTypes.app_init, "1")
        SQL2.SaveDbConnections(IniPath, "NinjaAutoprov", New List(Of SQL2.DB_Connection) From {New SQL2.DB_Connection(3, "g", 2, connectionString)})
    End Sub

    Protected Sub WriteIni(ByVal elements As String)
        IO.File.WriteAllText(IniPath, "<?xml version=""1.0"" encoding=""utf-8""?><NinjaAutoprov>" & elements & "</NinjaAutoprov>")
    End Sub
End Class
