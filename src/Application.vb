' Keeps process-wide values in ASP.NET application state: a tools object, a license object, the
' database connection list, a close-connection flag, and values read from the XML config or from
' global queries. InitApplication fills the core entries at startup. SetDbConnections reloads the
' connection list on demand. SetApplicationGlobalVariable creates or refreshes one named entry.
' GetApplicationGlobalVariable reads an entry and, for a few names, builds a fallback when it is
' missing. Every method except SetDbConnections reaches application state through
' HttpContext.Current, so those methods need a live request context.
Imports HelpersObnorelPublic
Public Class Application
    ''' <summary>
    ''' Writes all four entries inside one Lock/UnLock pair so requests see them together,
    ''' overwriting any existing values.
    ''' </summary>
    Public Shared Sub InitApplication()
        Dim app As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
        app.Lock()

        app.Set("Application_NinjaToolsHelper", New NinjaTools.NinjaComTools())
        app.Set("Application_License", New XLicense.Lic(False, True, ""))
        'setting global variables
        app.Set("AppDbConnections", SQL2.ReadDbConnections(HelpersAutoprov.INI.GetIniFilePath, "NinjaAutoprov", Nothing))
        app.Set("AppAllowCloseDbConnection", True)
        app.UnLock()
    End Sub
    ''' <summary>
    ''' Reads the list from the same file path and section as InitApplication. With forceReload
    ''' False this does nothing once the entry exists.
    ''' </summary>
    Public Shared Sub SetDbConnections(application As System.Web.HttpApplicationState, ByVal forceReload As Boolean)
        If forceReload OrElse application("AppDbConnections") Is Nothing Then
            application.Lock()
            application.Set("AppDbConnections", SQL2.ReadDbConnections(HelpersAutoprov.INI.GetIniFilePath, "NinjaAutoprov", Nothing))
            application.UnLock()
        End If
    End Sub
    ''' <summary>
    ''' Returns the stored entry as is. For five names, a missing entry gets a freshly built
    ''' fallback that is returned but not stored, so each such call rebuilds it until something sets
    ''' the entry. Any other missing name returns Nothing.
    ''' </summary>
    Public Shared Function GetApplicationGlobalVariable(ByVal varName As String) As Object
        Dim retval As Object = System.Web.HttpContext.Current.Application(varName)
        If retval Is Nothing Then
            Select Case varName
                Case "Application_NinjaToolsHelper"
                    retval = New NinjaTools.NinjaComTools()
                Case "Application_License"
                    ' Before building a license fallback, makes sure the tools entry exists in
                    ' application state.
                    SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
                    retval = New XLicense.Lic(False, True, "")
                Case "Application_AutoBackup"
                    ' GetValue returns strings, so CBool/CInt convert them. For example, the
                    ' default auto_backup 0 gives False and the default poll_counter_timer gives
                    ' 120.
                    retval = CBool(INI.GetValue(INI.VarTypes.auto_backup, INI.DefaultValues.auto_backup))
                Case "Application_AutoBackupTimer"
                    retval = CInt(INI.GetValue(INI.VarTypes.auto_backup_timer, INI.DefaultValues.auto_backup_timer))
                Case "Application_PollCounterTimer"
                    retval = CInt(INI.GetValue(INI.VarTypes.poll_counter_timer, INI.DefaultValues.poll_counter_timer))
            End Select

        End If

        Return retval
    End Function
    ''' <summary>
    ''' Builds the entry when it is missing or when reloadValue is True. A name not listed in the
    ''' Select stores Nothing, which clears that entry.
    ''' </summary>
    Public Shared Sub SetApplicationGlobalVariable(ByVal varName As String, ByVal reloadValue As Boolean)
        'SET GLOBAL APP STORED VALUES "ONLY IF IT IS NOT SET OR THEIR VALUE IS AUTO UPDATED"
        Dim app As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
        Try
            'check for empty objects, if so force app variable update
            If varName = "Application_PollData" Then
                If app(varName) IsNot Nothing AndAlso TypeOf app(varName) Is DataSet Then
                    Dim ds As DataSet = app(varName)
                    ' Poll data counts as unusable when the DataSet has fewer than six tables or
                    ' any table has no columns. Clearing it here makes the next check rebuild it
                    ' even when reloadValue is False.
                    If ds.Tables.Count < 6 Then
                        app(varName) = Nothing
                    Else
                        Dim dt As DataTable
                        For Each dt In ds.Tables
                            If dt.Columns.Count = 0 Then
                                app(varName) = Nothing : Exit For
                            End If
                        Next
                    End If
                End If
            End If

            If app(varName) Is Nothing Or reloadValue Then
                Dim varValue As Object = Nothing
                ' The lock also covers the query calls, so other writers to application state wait
                ' while poll data, salts or profiles load.
                app.Lock()
                Select Case varName
                    Case "Application_NinjaToolsHelper"
                        varValue = New NinjaTools.NinjaComTools()
                    Case "Application_License"
                        varValue = New XLicense.Lic(False, True, "")
                    Case "AppAllowCloseDbConnection"
                        varValue = True
                    Case "Application_AutoBackup"
                        varValue = CBool(INI.GetValue(INI.VarTypes.auto_backup, INI.DefaultValues.auto_backup))
                    Case "Application_AutoBackupTimer"
                        varValue = CInt(INI.GetValue(INI.VarTypes.auto_backup_timer, INI.DefaultValues.auto_backup_timer))
                    Case "Application_PollCounterTimer"
                        varValue = CInt(INI.GetValue(INI.VarTypes.poll_counter_timer, INI.DefaultValues.poll_counter_timer))
                    Case "Application_Context"
                        varValue = System.Web.HttpContext.Current
                    Case "Application_PollData"
                        varValue = Queries.GlobalQueries.GetPollData
                    Case "Application_BrandParamSalts"
                        varValue = Queries.GlobalQueries.GetBrandsParamSalts
                    Case "Application_Profiles"
                        varValue = Queries.GlobalQueries.GetAllProfiles
                End Select

                app(varName) = varValue
                app.UnLock()
            End If
        Catch ex As Exception
            ' Errors are logged with the entry name and not rethrown, so the caller gets no
            ' signal. The entry is left as it was before the assignment.
            Log.WriteLog("SetApplicationGlobalVariable", String.Format("Application({0}). Error: {1}", varName, ex.Message))
            app.UnLock()
        End Try

    End Sub
End Class
