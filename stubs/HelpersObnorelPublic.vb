' Stand-in for the maker's HelpersObnorelPublic library, which cannot be had: only the members
' this program calls, written from their callers.
Namespace HelpersObnorelPublic
    Public Class SQL2
        Public Class DB_Connection
            Public id As Integer
            Public guid As String
            Public db_type As Integer
            Public connection_string As String

            Public Sub New(ByVal id As Integer, ByVal guid As String, ByVal db_type As Integer, ByVal connection_string As String)
                Me.id = id : Me.guid = guid : Me.db_type = db_type : Me.connection_string = connection_string
            End Sub
        End Class

        ''' <summary>
        ''' The connections stored under rootName/db_connections, or none when the file or the element
        ''' is missing. The callers pass Nothing as the third argument; it is not used here.
        ''' </summary>
        Public Shared Function ReadDbConnections(ByVal filePath As String, ByVal rootName As String, ByVal unused As Object) As List(Of DB_Connection)
            Dim cons As New List(Of DB_Connection)
            Dim xmlDoc As New System.Xml.XmlDocument
            Try
                xmlDoc.Load(filePath)
            Catch ex As Exception
                Return cons
            End Try
            For Each n As System.Xml.XmlNode In xmlDoc.SelectNodes(String.Format("/{0}/db_connections/db_connection", rootName))
                cons.Add(New DB_Connection(CInt(n("id").InnerText), n("guid").InnerText, CInt(n("db_type").InnerText), n("connection_string").InnerText))
            Next
            Return cons
        End Function

        ''' <summary>Writes the connections under rootName in place of those already in the file.</summary>
        Public Shared Sub SaveDbConnections(ByVal filePath As String, ByVal rootName As String, ByVal cons As List(Of DB_Connection))
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(filePath)
            Dim root As System.Xml.XmlNode = xmlDoc.SelectSingleNode("/" & rootName)
            Dim old As System.Xml.XmlNode = root.SelectSingleNode("db_connections")
            If old IsNot Nothing Then root.RemoveChild(old)
            Dim list As System.Xml.XmlNode = XML.XmlBuilder.XmlAppendNode(xmlDoc, root, "db_connections", Nothing)
            For Each c As DB_Connection In cons
                Dim n As System.Xml.XmlNode = XML.XmlBuilder.XmlAppendNode(xmlDoc, list, "db_connection", Nothing)
                XML.XmlBuilder.XmlAppendNode(xmlDoc, n, "id", c.id)
                XML.XmlBuilder.XmlAppendNode(xmlDoc, n, "guid", c.guid)
                XML.XmlBuilder.XmlAppendNode(xmlDoc, n, "db_type", c.db_type)
                XML.XmlBuilder.XmlAppendNode(xmlDoc, n, "connection_string", c.connection_string)
            Next
            xmlDoc.Save(filePath)
        End Sub

        Public Shared Function BuildConnectionString_OLEDB(ByVal filePath As String) As String
            Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath
        End Function

        ''' <summary>
        ''' Runs sql on the connection's database; each result set becomes a table. Only MariaDB/MySQL,
        ''' through MySqlConnector: db_type 1 is an OLEDB (Access) file, which needs Windows.
        ''' </summary>
        Public Shared Function GetDataSet(ByVal con As DB_Connection, ByVal sql As String) As System.Data.DataSet
            If con.db_type = 1 Then Throw New NotSupportedException("db_type 1 is an OLEDB (Access) file, which needs Windows")
            Dim ds As New System.Data.DataSet
            Using adapter As New MySqlConnector.MySqlDataAdapter(sql, con.connection_string)
                adapter.Fill(ds)
            End Using
            Return ds
        End Function
    End Class

    Public Class Common
        ''' <summary>A new random identifier of length hex digits.</summary>
        Public Shared Function NewGUID(ByVal length As Integer) As String
            Dim s As String = ""
            Do While s.Length < length
                s &= System.Guid.NewGuid().ToString("N")
            Loop
            Return s.Substring(0, length)
        End Function
    End Class

    Public Class Data
        Public Shared Function XMLtoGeneric(Of T)(ByVal xml As String, ByVal rootName As String) As T
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(rootName))
            Return serializer.Deserialize(New System.IO.StringReader(xml))
        End Function
    End Class

    Namespace XML
        Public Class XmlBuilder
            ''' <summary>Appends an element holding value as its text (Nothing gives an empty one).</summary>
            Public Shared Function XmlAppendNode(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal name As String, ByVal value As String) As System.Xml.XmlNode
                Dim n As System.Xml.XmlElement = doc.CreateElement(name)
                n.InnerText = If(value, "")
                Return parent.AppendChild(n)
            End Function
        End Class
    End Namespace

    Public Class Log
        ''' <summary>Appends one dated line to log.txt in the program's base directory.</summary>
        Public Shared Sub WriteLog(ByVal source As String, ByVal message As String)
            System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt"),
                String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}{3}", Now, source, message, Environment.NewLine))
        End Sub
    End Class
End Namespace
