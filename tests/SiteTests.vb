''' <summary>The frame every page shares: the master page's menu and the sign-in.</summary>
Public Class SiteTests

    <Fact>
    Public Sub PagesRenderInsideTheMasterMenu()
        Dim web As New WebSession()
        web.Get("AlarmReset_ST.aspx")
        Assert.Equal(200, web.Status)
        Assert.Contains("href=""NodeData1.aspx""", web.Html)
        Assert.Contains("value=""Reset All""", web.Html)
    End Sub

    <Fact>
    Public Sub SigningInAsMasterReturnsToTheReturnUrl()
        Dim web As New WebSession()
        ' The page sends its own URL, parameters and all, not encoded.
        web.Get("Graph_BTRS_WBM.aspx?SID=7&NID=40,41&SD=12/13/2026&ED=12/14/2026")
        Assert.Contains("login.aspx?ReturnUrl=", web.Url)
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "master"}, {"Password_TextBox", "wrong"}})
        Assert.Contains("Unknown user name or password.", web.Html)
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "master"}, {"Password_TextBox", "master"}})
        Assert.EndsWith("Graph_BTRS_WBM.aspx?SID=7&NID=40,41&SD=12/13/2026&ED=12/14/2026", web.Url)
        Assert.Contains("Signed in as master", web.Html)
    End Sub

End Class
