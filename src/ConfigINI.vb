Namespace Global.AutoprovLibs.v2.Structures.ConfigINI
    ''' <summary>
    ''' The settings file read whole by INI.ReadConfigINI. Elements not named here are left out.
    ''' </summary>
    Public Class NinjaAutoprov
        Public server_syncs As New List(Of server_sync)

        Public Class server_sync
            Public enabled As Boolean
            Public type As Integer
            Public description As String
            Public time_stamp As Date
            Public is_bg_task As Boolean
            Public bg_task_timer_in_minutes As Integer
            Public save_xml_results As Boolean
            Public xml_results_folder As String
        End Class
    End Class
End Namespace
