''' <summary>
''' Reads and writes application settings kept as child elements of one root element in an XML file
''' at a fixed path. GetValue and SetValue map each VarTypes member to an element of the same name,
''' and GetValue writes the supplied default back when the element or file is unusable.
''' DefaultValues supplies those defaults. TranslateConfigINI moves values from the older
''' VarTypesOLD element names to the current names and into a saved connection list. ReadConfigINI
''' converts the whole file into a structure and, through SaveDbSync, makes sure a phone-license
''' server_sync entry exists.
''' </summary>
Public Class INI
    ''' <summary>
    ''' Fallbacks handed to GetValue as strings, so the integer constants are converted implicitly
    ''' at the call site.
    ''' </summary>
    Public Class DefaultValues
        Public Class Sync
            Public Class PhoneLicenses
                Public Const enabled As Boolean = False
                ''' <summary>
                ''' Equals SyncType.PhoneLicenses, which is the number ReadConfigINI and SaveDbSync
                ''' match server_sync entries on.
                ''' </summary>
                Public Const type As Integer = INI.SyncType.PhoneLicenses
                ''' <summary>
                ''' These Shared fields have no initializer, so time_stamp holds Date's default and
                ''' description and xml_results_folder hold Nothing unless assigned elsewhere.
                ''' </summary>
                Public Shared time_stamp As Date
                Public Shared description As String
                Public Const is_bg_task As Boolean = False
                Public Const bg_task_timer_in_minutes As Integer = 2
                Public Const save_xml_results As Boolean = False
                Public Shared xml_results_folder As String
            End Class
        End Class

        Public Const db_type As Integer = 1
        Public Const mysql_host As String = "localhost"
        Public Const mysql_port As String = "3306"
        Public Const mysql_database As String = "ninja_autoprov"
        Public Const mysql_user As String = "root"
        Public Const mysql_password As String = ""
        Public Const mysql_timeout As String = "300"

        Public Const app_init As String = "1"
        Public Const app_check_db As String = "1"

        Public Const oledb_file_path As String = "c:\NinjaAutoprovAppData\NinjaAutoprov.mdb"
        Public Const sqlite_database_path As String = "c:\NinjaAutoprovAppData\NinjaAutoprov.db3"

        Public Const apr_template_file_path As String = "c:\xwcg\xwcg_template.apr"
        Public Const use_crypted_incoming_params As Integer = 1
        Public Const auto_backup As Integer = 0
        Public Const auto_backup_timer As Integer = 0

        Public Const db_backup_enabled As Integer = 1
        Public Const db_backup_timer As Integer = 1440
        Public Const db_backup_max_count As Integer = 10

        Public Const poll_counter_timer As Integer = 120
    End Class

    ''' <summary>
    ''' Every read and write in this class, and the saved connection list, use this one path.
    ''' </summary>
    Public Shared Function GetIniFilePath() As String
        Return "C:\NinjaAutoprovAppData\config.ini"
    End Function
    ''' <summary>
    ''' Element names of the older layout. TranslateConfigINI reads them and removes each one it
    ''' finds.
    ''' </summary>
    Public Enum VarTypesOLD As Integer
        APP_INITIALIZED = 1
        DB_TYPE = 2
        MYSQL_CONNECTION_STRING = 3
        OLEDB_FILE_PATH = 4
        SQLITE_DATABASE_PATH = 5
        APR_TEMPLATE_FILE_PATH = 6
        USE_CRYPTED_INCOMING_PARAMS = 7
        AUTO_BACKUP = 8
        AUTO_BACKUP_TIMER = 9
    End Enum
    ''' <summary>
    ''' Member names double as element names, so renaming a member changes which element is read and
    ''' written. The numeric values never reach the file.
    ''' </summary>
    Public Enum VarTypes As Integer
        app_init = 1
        app_check_db = 2
        apr_template_file_path = 3
        use_crypted_incoming_params = 4
        auto_backup = 5
        auto_backup_timer = 6
        db_backup_enabled = 7
        db_backup_timer = 8
        db_backup_max_count = 9
        poll_counter_timer = 10
        log_license_validation = 11
        log_software_sign = 12
        log_software_patch_info = 13
    End Enum
    ''' <summary>
    ''' Loads the file on every call. Example: asking for poll_counter_timer with default "120" when
    ''' the element is missing writes that element with text 120 and returns "120".
    ''' </summary>
    Public Shared Function GetValue(ByVal varType As INI.VarTypes, ByVal defaultValue As String) As String
        Dim retValue As String = ""

        Dim xmlDoc As New Xml.XmlDocument
        Try
            xmlDoc.Load(GetIniFilePath)

            Dim varName As String = [Enum].GetName(GetType(VarTypes), varType)
            Dim x As Xml.XmlElement = xmlDoc.DocumentElement

            ' The XPath is absolute, so only a direct child of a root with that exact name
            ' matches.
            Dim n As Xml.XmlElement = x.SelectSingleNode("/NinjaAutoprov/" & varName)
            If n Is Nothing Then
                SetValue(varType, defaultValue) : retValue = defaultValue
            Else
                retValue = n.InnerText
            End If
        Catch ex As Exception
            ' Any load or lookup failure returns the default, after SetValue writes it. SetValue
            ' recreates the file first if it cannot be parsed.
            SetValue(varType, defaultValue) : retValue = defaultValue

            ' For app_init the caller gets "0" on failure, while the file receives the default.
            If varType = VarTypes.app_init Then retValue = "0"
        End Try

        Return retValue
    End Function
    ''' <summary>
    ''' Returns True whenever it reaches the end. Exceptions from rebuilding or saving the file
    ''' propagate to the caller.
    ''' </summary>
    Public Shared Function SetValue(ByVal varType As INI.VarTypes, ByVal value As String) As Boolean
        Dim xmlDoc As New Xml.XmlDocument
        Dim varName As String
        Dim xmlFilePath As String = GetIniFilePath()
        Try
            xmlDoc.Load(xmlFilePath)
        Catch ex As Exception
            Try
                ' Copies an unreadable file to a .bkp beside it, overwriting an older backup. A
                ' failed copy is ignored and the delete still runs.
                System.IO.File.Copy(xmlFilePath, xmlFilePath & ".bkp", True)
            Catch

            End Try

            System.IO.File.Delete(xmlFilePath)

            ' Writes a new indented UTF-8 file holding only an empty root element, then reloads
            ' it, so the code below always has a root to append to.
            Dim writer As New System.Xml.XmlTextWriter(xmlFilePath, System.Text.Encoding.UTF8)
            writer.Formatting = Xml.Formatting.Indented
            writer.Indentation = 2
            writer.WriteStartDocument(True)
            writer.WriteStartElement("NinjaAutoprov")
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            xmlDoc.Load(xmlFilePath)
        End Try

        varName = [Enum].GetName(GetType(VarTypes), varType)
        Dim x As Xml.XmlElement = xmlDoc.DocumentElement

        ' An existing element is swapped for a new one rather than having its text changed, which
        ' drops any attributes or children it had.
        Dim n As Xml.XmlElement = x.SelectSingleNode("/NinjaAutoprov/" & varName)
        If n Is Nothing Then
            n = xmlDoc.CreateElement(varName)
            n.InnerText = value
            x.AppendChild(n)
        Else
            Dim newNode As Xml.XmlElement = xmlDoc.CreateElement(varName)
            newNode.InnerText = value
            x.ReplaceChild(newNode, n)
        End If

        xmlDoc.Save(xmlFilePath)

        Return True
    End Function
    ''' <summary>
    ''' Runs only when the file loads and still holds the old APP_INITIALIZED element. After one
    ''' completed run, later calls exit early.
    ''' </summary>
    Public Shared Sub TranslateConfigINI()
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlFilePath As String = GetIniFilePath()
        Try
            xmlDoc.Load(xmlFilePath)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim x As Xml.XmlElement = xmlDoc.DocumentElement
        Dim appInitName As String = [Enum].GetName(GetType(VarTypesOLD), VarTypesOLD.APP_INITIALIZED)
        Dim appInitNode As Xml.XmlElement = x.SelectSingleNode("/NinjaAutoprov/" & appInitName)
        If appInitNode Is Nothing Then Exit Sub

        ' Each GetOldNodeValue call also removes the element it read from the in-memory document,
        ' so the save below drops the old elements from the file.
        Dim initialized As String = GetOldNodeValue(x, VarTypesOLD.APP_INITIALIZED)
        Dim db_type As String = GetOldNodeValue(x, VarTypesOLD.DB_TYPE)
        Dim constring As String = GetOldNodeValue(x, VarTypesOLD.MYSQL_CONNECTION_STRING)
        Dim oleDbFilePath As String = GetOldNodeValue(x, VarTypesOLD.OLEDB_FILE_PATH)
        Dim apr_template As String = GetOldNodeValue(x, VarTypesOLD.APR_TEMPLATE_FILE_PATH)
        Dim useCryptedParams As String = GetOldNodeValue(x, VarTypesOLD.USE_CRYPTED_INCOMING_PARAMS)
        Dim autoBackup As String = GetOldNodeValue(x, VarTypesOLD.AUTO_BACKUP)
        Dim autoBackupTimer As String = GetOldNodeValue(x, VarTypesOLD.AUTO_BACKUP_TIMER)

        xmlDoc.Save(xmlFilePath)

        ' app_init is set to "0" after translation, whatever the old initialized value was.
        SetValue(VarTypes.app_init, "0")

        ' A string compared > "" is True for any non-empty text, so only values present in the old
        ' file are carried over.
        If apr_template > "" Then SetValue(VarTypes.apr_template_file_path, apr_template)
        If useCryptedParams > "" Then SetValue(VarTypes.use_crypted_incoming_params, useCryptedParams)
        If autoBackup > "" Then SetValue(VarTypes.auto_backup, autoBackup)
        If autoBackupTimer > "" Then SetValue(VarTypes.auto_backup_timer, autoBackupTimer)

        'CONNECTION TO MYSQL
        If db_type > "" Then
            ' For db_type "1" the connection string is built from the old file-path element
            ' instead of the connection-string element. Other types keep the old connection
            ' string.
            If db_type = "1" Then
                constring = HelpersObnorelPublic.SQL2.BuildConnectionString_OLEDB(oleDbFilePath)
            End If

            Dim cons As New List(Of HelpersObnorelPublic.SQL2.DB_Connection)
            ' Saves one connection built from 0, a new GUID value, the old db_type and the chosen
            ' string, under the same root section of the same file.
            cons.Add(New HelpersObnorelPublic.SQL2.DB_Connection(0, HelpersObnorelPublic.Common.NewGUID(32), db_type, constring))
            HelpersObnorelPublic.SQL2.SaveDbConnections(HelpersAutoprov.INI.GetIniFilePath(), "NinjaAutoprov", cons)
        End If
    End Sub
    ''' <summary>
    ''' Returns "" when the element is missing or any error occurs. Callers treat "" as not present.
    ''' </summary>
    Private Shared Function GetOldNodeValue(ByVal xmlRoot As Xml.XmlElement, ByVal varType As INI.VarTypesOLD) As String
        Dim result As String = ""
        Try
            Dim varName As String = [Enum].GetName(GetType(VarTypesOLD), varType)
            Dim n As Xml.XmlElement = xmlRoot.SelectSingleNode("/NinjaAutoprov/" & varName)
            If n IsNot Nothing Then
                result = n.InnerText
                xmlRoot.RemoveChild(n)
            End If
        Catch ex As Exception
        End Try

        Return result
    End Function

    Public Enum SyncType As Integer
        PhoneLicenses = 151
    End Enum

    ''' <summary>
    ''' Returns Nothing if the file cannot be loaded or converted. An exception after conversion
    ''' still returns the structure as built so far.
    ''' </summary>
    Public Shared Function ReadConfigINI() As AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov
        Dim s As AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov = Nothing

        Dim xmlDoc As New Xml.XmlDocument
        Try
            xmlDoc.Load(GetIniFilePath())
            s = HelpersObnorelPublic.Data.XMLtoGeneric(Of AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov)(xmlDoc.InnerXml, "NinjaAutoprov")

            'VALIDATE ALL NODES EXIST
            Dim n As AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov.server_sync = s.server_syncs.Find(Function(x) x.type = SyncType.PhoneLicenses)
            If n Is Nothing Then
                ' A missing phone-license sync gets this fixed initial timestamp. It is written to
                ' the file through SaveDbSync and also used in the in-memory entry, so both hold
                ' the same value.
                Dim initDate As New Date(1899, 12, 31, 23, 59, 59)
                SaveDbSync(SyncType.PhoneLicenses, initDate)

                n = New AutoprovLibs.v2.Structures.ConfigINI.NinjaAutoprov.server_sync
                n.enabled = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.enabled
                n.type = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.type
                n.description = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.description
                n.time_stamp = initDate
                n.is_bg_task = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.is_bg_task
                n.save_xml_results = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.save_xml_results
                n.bg_task_timer_in_minutes = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.bg_task_timer_in_minutes
                n.xml_results_folder = HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.xml_results_folder

                ' The remaining fields of the added entry come from
                ' DefaultValues.Sync.PhoneLicenses.
                s.server_syncs.Add(n)
            End If
        Catch ex As Exception
        End Try

        Return s
    End Function
    ''' <summary>
    ''' Ensures a server_sync element for syncType exists under server_syncs and sets its
    ''' time_stamp. An unreadable file is backed up and recreated the same way SetValue does it.
    ''' </summary>
    Public Shared Function SaveDbSync(ByVal syncType As SyncType, ByVal timeStamp As Date) As Boolean

        Dim xmlFilePath As String = GetIniFilePath()
        Dim xmlDoc As New Xml.XmlDocument
        Try
            xmlDoc.Load(xmlFilePath)
        Catch ex As Exception
            Try
                ' As in SetValue, a backup is attempted before deleting.
                System.IO.File.Copy(xmlFilePath, xmlFilePath & ".bkp", True)
            Catch

            End Try

            System.IO.File.Delete(xmlFilePath)

            Dim writer As New System.Xml.XmlTextWriter(xmlFilePath, System.Text.Encoding.UTF8)
            writer.Formatting = Xml.Formatting.Indented
            writer.Indentation = 2
            writer.WriteStartDocument(True)
            writer.WriteStartElement("NinjaAutoprov")
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            xmlDoc.Load(xmlFilePath)
        End Try

        ' Example: the initial date from ReadConfigINI becomes the text 1899-12-31T23:59:59.
        Dim timeStampFormatted As String = Format(timeStamp, "yyyy-MM-ddTHH:mm:ss")

        Dim s As String = String.Format("/{0}/server_syncs", "NinjaAutoprov")
        Dim n As Xml.XmlNode = xmlDoc.SelectSingleNode(s)
        If n Is Nothing Then
            ' A missing server_syncs is appended to ChildNodes(1), the second top-level node. That
            ' is the root when the file starts with an XML declaration, as the rebuilt file does.
            n = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "server_syncs", "")
        End If

        Dim existingNode As Xml.XmlNode = Nothing
        ' Each type child's text is compared with syncType's numeric value, for example 151 for
        ' PhoneLicenses. If several entries match, the last one wins.
        For Each syncNode As Xml.XmlNode In xmlDoc.SelectNodes(String.Format("{0}/server_sync", s))
            Dim tNode As Xml.XmlNode = syncNode.SelectSingleNode("type")
            If tNode IsNot Nothing AndAlso tNode.InnerXml = syncType Then
                existingNode = syncNode
            End If
        Next

        If existingNode Is Nothing Then
            ' A new entry takes its description and other settings from the PhoneLicenses defaults
            ' whatever syncType is, with booleans written as 1 or 0.
            existingNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, n, "server_sync", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "type", syncType)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "time_stamp", timeStampFormatted)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "description", HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.description)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "is_bg_task", IIf(HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.is_bg_task, 1, 0))
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "bg_task_timer_in_minutes", HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.bg_task_timer_in_minutes)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "save_xml_results", IIf(HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.save_xml_results, 1, 0))
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, existingNode, "xml_results_folder", HelpersAutoprov.INI.DefaultValues.Sync.PhoneLicenses.xml_results_folder)
        Else 'Only update timestamp
            ' ReplaceChild needs tsNode to be an existing child, so an entry with no time_stamp
            ' element makes this step throw.
            Dim tsNode As Xml.XmlNode = existingNode.SelectSingleNode("time_stamp")
            Dim newNode As Xml.XmlElement = xmlDoc.CreateElement("time_stamp")
            newNode.InnerXml = timeStampFormatted
            existingNode.ReplaceChild(newNode, tsNode)
        End If


        ' Returns True after saving. Errors other than a failed initial load propagate to the
        ' caller.
        xmlDoc.Save(xmlFilePath)

        Return True
    End Function
End Class
