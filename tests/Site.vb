''' <summary>
''' Reaches the site that start.sh runs on 127.0.0.1:8080 as a browser does, and its database
''' through the connection string in site/web.config.
''' </summary>
Public Module Site
    Public Const Address As String = "http://127.0.0.1:8080"
    Public Const HomePage As String = "/CSSD/CSSDHome.aspx"

    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(sFolder, "site", "web.config"))
            sFolder = IO.Path.GetDirectoryName(sFolder.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return IO.Path.Combine(sFolder, "site")
    End Function

    ''' <summary>A code that no earlier run has used.</summary>
    Public Function NewCode() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()
    End Function

    ''' <summary>Runs SQL on the site's database with the values as @p0, @p1, ...; answers the first column of the first row.</summary>
    Public Function Sql(sSql As String, ParamArray values As Object()) As Object
        Dim sConnection As String = XDocument.Load(IO.Path.Combine(Root, "web.config")).Descendants("add").
            First(Function(e) e.@name = "CAS").@connectionString
        Using connection As New NpgsqlConnection(sConnection), command As New NpgsqlCommand(sSql, connection)
            For nIndex As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & nIndex, values(nIndex))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A browser that has signed in at the hospital through the sign-in stand-in.</summary>
    Public Function SignIn(sHospital As String) As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Address)}
        client.GetAsync("/SignIn?HoCode=" & sHospital & "&ReturnUrl=" & HomePage).Result.EnsureSuccessStatusCode()
        Return client
    End Function

    ''' <summary>Calls the page method as the page's script does, and answers its "d".</summary>
    Public Function FillMachineSchedule(client As HttpClient, paramData As Dictionary(Of String, String)) As Dictionary(Of String, Object)
        Dim serializer As New Web.Script.Serialization.JavaScriptSerializer()
        Dim body As New StringContent(serializer.Serialize(New With {paramData}), Text.Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = client.PostAsync(HomePage & "/FillMachineSchedule", body).Result
        response.EnsureSuccessStatusCode()
        Return serializer.Deserialize(Of Dictionary(Of String, Dictionary(Of String, Object)))(response.Content.ReadAsStringAsync().Result)("d")
    End Function

    ''' <summary>The request of the page's script for one day, first page of seven.</summary>
    Public Function Request(sDate As String, sMachines As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"Date", sDate}, {"Machines", sMachines}, {"Page", "0"}, {"DisplayCount", "7"}}
    End Function

    Public Function Machine(sName As String, Optional sType As String = "C") As String
        Dim sCode As String = NewCode()
        Sql("INSERT INTO equipment (eq_code, eq_name, eq_type) VALUES (@p0, @p1, @p2)", sCode, sName, sType)
        Return sCode
    End Function
End Module
