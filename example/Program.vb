' The start of the library: does the web host's part for one request, starts the application, then
' refreshes and prints each global value named on the command line.
Module Program
    Sub Main(ByVal args As String())
        ' An ASP.NET host sets the application's virtual path and each request's context.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/", ""), New System.Web.HttpResponse(IO.TextWriter.Null))
        HelpersAutoprov.Application.InitApplication()

        For Each name As String In args
            HelpersAutoprov.Application.SetApplicationGlobalVariable(name, True)

            Dim value As Object = HelpersAutoprov.Application.GetApplicationGlobalVariable(name)
            If TypeOf value Is DataSet Then
                Console.WriteLine(name & ":")
                For Each table As DataTable In value.Tables
                    Console.WriteLine("  " & table.TableName)
                    PrintRows(table)
                Next
            ElseIf TypeOf value Is DataTable Then
                Console.WriteLine(name & ":")
                PrintRows(value)
            Else
                Console.WriteLine("{0}: {1}", name, value)
            End If
        Next
    End Sub

    Private Sub PrintRows(ByVal table As DataTable)
        For Each row As DataRow In table.Rows
            Console.WriteLine("    " & String.Join(", ", row.ItemArray))
        Next
    End Sub
End Module
