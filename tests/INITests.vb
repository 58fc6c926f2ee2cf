Imports System.Xml
Imports Xunit
Imports HelpersAutoprov
Imports HelpersObnorelPublic

''' <summary>
''' Tests of the settings file at IniPath. TestBase deletes it and its .bkp copy before each test,
''' so each test starts with no file.
''' </summary>
Public Class INITests
    Inherits TestBase

    <Fact>
    Public Sub SetValueThenGetValue_MissingElementGetsDefaultWrittenBack()
        ' After SetValue, the stored text wins over the default passed to GetValue.
        INI.SetValue(INI.VarTypes.poll_counter_timer, "60")
        Assert.Equal("60", INI.GetValue(INI.VarTypes.poll_counter_timer, "120"))

        ' auto_backup_timer has no element yet, so the first call returns its default "7" and
        ' writes it to the file. The second call then reads "7" and ignores the default "9".
        Assert.Equal("7", INI.GetValue(INI.VarTypes.auto_backup_timer, "7"))
        Assert.Equal("7", INI.GetValue(INI.VarTypes.auto_backup_timer, "9"))
        Assert.Equal("60", INI.GetValue(INI.VarTypes.poll_counter_timer, "120"))

        ' Characters special to XML, & and <, are expected to come back from the file unchanged.
        INI.SetValue(INI.VarTypes.apr_template_file_path, "c:\R&D <new>\t.apr")
        Assert.Equal("c:\R&D <new>\t.apr", INI.GetValue(INI.VarTypes.apr_template_file_path, ""))
    End Sub

    <Fact>
    Public Sub UnreadableFile_KeptAsBkpAndRecreated()
        IO.File.WriteAllText(IniPath, "not xml")
        ' The default of app_init is written, but the caller gets "0".
        Assert.Equal("0", INI.GetValue(INI.VarTypes.app_init, "1"))
        ' The unreadable content is expected to be kept as IniPath plus ".bkp" before a new file
        ' is written.
        Assert.Equal("not xml", IO.File.ReadAllText(IniPath & ".bkp"))
        ' The recreated file now holds the "1" written as app_init's default, so the default "5"
        ' is not used.
        Assert.Equal("1", INI.GetValue(INI.VarTypes.app_init, "5"))
    End Sub

    <Theory>
    <InlineData("1", "c:\old.mdb")>
    <InlineData("2", "Server=old;Database=ninja")>
    Public Sub TranslateConfigINI_MigratesOldLayout(ByVal dbType As String, ByVal expectedInConnection As String)
        ' This is the old upper-case layout, with APP_INITIALIZED set, both connection forms and
        ' an empty AUTO_BACKUP_TIMER. The &amp; is read back as & by the last assert of this
        ' block.
        WriteIni("<APP_INITIALIZED>1</APP_INITIALIZED><DB_TYPE>" & dbType & "</DB_TYPE>" &
                 "<MYSQL_CONNECTION_STRING>Server=old;Database=ninja</MYSQL_CONNECTION_STRING>" &
                 "<OLEDB_FILE_PATH>c:\old.mdb</OLEDB_FILE_PATH><AUTO_BACKUP>1</AUTO_BACKUP><AUTO_BACKUP_TIMER></AUTO_BACKUP_TIMER>" &
                 "<APR_TEMPLATE_FILE_PATH>c:\R&amp;D\t.apr</APR_TEMPLATE_FILE_PATH>")
        INI.TranslateConfigINI()

        Dim doc As New XmlDocument
        doc.Load(IniPath)
        For Each old As String In {"APP_INITIALIZED", "DB_TYPE", "MYSQL_CONNECTION_STRING", "OLEDB_FILE_PATH", "AUTO_BACKUP", "AUTO_BACKUP_TIMER"}
            Assert.Null(doc.DocumentElement(old))
        Next
        ' app_init is expected to become "0" even though APP_INITIALIZED was "1". auto_backup
        ' keeps "1", and the empty timer produces no new element.
        Assert.Equal("0", doc.DocumentElement("app_init").InnerText)
        Assert.Equal("1", doc.DocumentElement("auto_backup").InnerText)
        Assert.Null(doc.DocumentElement("auto_backup_timer"))
        Assert.Equal("c:\R&D\t.apr", INI.GetValue(INI.VarTypes.apr_template_file_path, ""))

        ' Migration is expected to give exactly one connection, with id 0, the old DB_TYPE as
        ' db_type and a 32-character guid. For db_type 1 its string holds the OLEDB file path; for
        ' 2 it holds the MySQL string.
        Dim cons As List(Of SQL2.DB_Connection) = SQL2.ReadDbConnections(IniPath, "NinjaAutoprov", Nothing)
        Assert.Single(cons)
        Assert.Equal(0, cons(0).id)
        Assert.Equal(CInt(dbType), cons(0).db_type)
        Assert.Equal(32, cons(0).guid.Length)
        Assert.Contains(expectedInConnection, cons(0).connection_string)
    End Sub

    <Fact>
    Public Sub TranslateConfigINI_WithoutAppInitialized_ChangesNothing()
        ' There is no APP_INITIALIZED element, so the file must stay exactly as written.
        WriteIni("<DB_TYPE>2</DB_TYPE><AUTO_BACKUP>1</AUTO_BACKUP>")
        Dim before As String = IO.File.ReadAllText(IniPath)
        INI.TranslateConfigINI()
        Assert.Equal(before, IO.File.ReadAllText(IniPath))
    End Sub

    <Fact>
    Public Sub ReadConfigINI_AddsPhoneLicensesSyncWhenMissing()
        ' With app_init "1" and no server_syncs, the first read is expected to add one
        ' PhoneLicenses entry.
        INI.SetValue(INI.VarTypes.app_init, "1")
        Dim s As AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov = INI.ReadConfigINI()
        Assert.Equal(INI.SyncType.PhoneLicenses, CType(s.server_syncs.Single().type, INI.SyncType))

        ' The second read must find that entry and not add another. Its type 151 is PhoneLicenses;
        ' the asserted time stamp is its default; the timer is 2 minutes; and it is not a
        ' background task.
        Dim sync As AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov.server_sync = INI.ReadConfigINI().server_syncs.Single()
        Assert.Equal(151, sync.type)
        Assert.Equal(New Date(1899, 12, 31, 23, 59, 59), sync.time_stamp)
        Assert.Equal(2, sync.bg_task_timer_in_minutes)
        Assert.False(sync.is_bg_task)
    End Sub

    <Fact>
    Public Sub SaveDbSync_NewEntryThenOnlyTimeStampReplaced()
        ' Starting from an unreadable file, SaveDbSync is expected to keep the old content as .bkp
        ' and write a new file holding a type 151 entry, with the time stamp in ISO form and no
        ' offset.
        IO.File.WriteAllText(IniPath, "not xml")
        INI.SaveDbSync(INI.SyncType.PhoneLicenses, New Date(2026, 1, 2, 3, 4, 5))
        Dim doc As New XmlDocument
        doc.Load(IniPath)
        Dim entry As XmlElement = doc.SelectSingleNode("/NinjaAutoprov/server_syncs/server_sync")
        Assert.Equal("151", entry("type").InnerText)
        Assert.Equal("2026-01-02T03:04:05", entry("time_stamp").InnerText)
        Assert.Equal("not xml", IO.File.ReadAllText(IniPath & ".bkp"))

        ' The description is changed by hand so the second save can show that only time_stamp is
        ' replaced in the existing entry and that no second entry is added.
        entry("description").InnerText = "kept"
        doc.Save(IniPath)
        INI.SaveDbSync(INI.SyncType.PhoneLicenses, New Date(2026, 12, 16, 23, 0, 0))
        doc.Load(IniPath)
        entry = doc.SelectSingleNode("/NinjaAutoprov/server_syncs").SelectNodes("server_sync").Cast(Of XmlElement).Single()
        Assert.Equal("2026-12-16T23:00:00", entry("time_stamp").InnerText)
        Assert.Equal("kept", entry("description").InnerText)
        Assert.Equal("2", entry("bg_task_timer_in_minutes").InnerText)
    End Sub
End Class
