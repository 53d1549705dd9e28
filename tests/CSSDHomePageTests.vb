''' <summary>
''' Requests the CSSD home page over HTTP. One test signs in at hospital H1 and expects the grid to
''' show a new type "C" machine's code with its name. That test also expects the grid to leave out a
''' machine of another type and to render the master's hidden address span. The other test turns off
''' redirects to see an anonymous request answered with 302 to the sign-in page, carrying the
''' encoded return URL and no grid.
''' </summary>
Public Class CSSDHomePageTests

    <Fact>
    Public Sub SignedInPageListsTheCssdMachines()
        Dim sName As String = "Autoclave " & NewCode()
        Dim sCode As String = Machine(sName)
        Dim sOtherType As String = Machine("Drill " & NewCode(), "D")

        Dim sPage As String = SignIn("H1").GetStringAsync(HomePage).Result

        Dim row As Match = Regex.Match(sPage, "txtMachineCode_\d+"" type=""hidden"" value=""" & sCode & """ />\s*</td><td class=""DocName"" align=""left"">(.*?)</td>")
        Assert.True(row.Success, sPage)
        Assert.Equal(sName, row.Groups(1).Value)
        Assert.DoesNotContain(sOtherType, sPage)
        Assert.Contains("id=""ctl00_lblHospitalAddress"" style=""visibility:hidden;padding:2px;""", sPage)
    End Sub

    <Fact>
    Public Sub PageSendsABrowserThatHasNotSignedInToSignIn()
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Address)}
            Dim response As HttpResponseMessage = client.GetAsync(HomePage).Result

            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal("/SignIn?ReturnUrl=%2fCSSD%2fCSSDHome.aspx", response.Headers.Location.OriginalString)
            Assert.DoesNotContain("grdMachines", response.Content.ReadAsStringAsync().Result)
        End Using
    End Sub
End Class
