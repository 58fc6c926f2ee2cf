Namespace Queries
    ''' <summary>
    ''' Reads the database of the first connection in application state under AppDbConnections, as
    ''' read from the settings file. The tables are those of schema.sql.
    ''' </summary>
    Public Class GlobalQueries
        Private Shared Function GetDbConnection() As HelpersObnorelPublic.SQL2.DB_Connection
            Dim app As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
            Application.SetDbConnections(app, False)
            Return app("AppDbConnections")(0)
        End Function
        ''' <summary>One table for each table of the schema, named after it.</summary>
        Public Shared Function GetPollData() As DataSet
            Dim tables() As String = {"brands", "models", "profiles", "profile_params", "phones", "phone_polls"}
            Dim ds As DataSet = HelpersObnorelPublic.SQL2.GetDataSet(GetDbConnection(), "SELECT * FROM " & String.Join("; SELECT * FROM ", tables))
            For i As Integer = 0 To tables.Length - 1
                ds.Tables(i).TableName = tables(i)
            Next
            Return ds
        End Function
        Public Shared Function GetBrandsParamSalts() As DataTable
            Return HelpersObnorelPublic.SQL2.GetDataSet(GetDbConnection(), "SELECT id, name, param_salt FROM brands").Tables(0)
        End Function
        Public Shared Function GetAllProfiles() As DataTable
            Return HelpersObnorelPublic.SQL2.GetDataSet(GetDbConnection(), "SELECT * FROM profiles").Tables(0)
        End Function
    End Class
End Namespace
