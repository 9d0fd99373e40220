''' <summary>The frame every page shares: the master page's menu and the sign-in.</summary>
Public Class SiteTests

    <Fact>
    Public Sub PagesRenderInsideTheMasterMenu()
        Dim web As New WebSession()
        ' Pages render inside the shared frame, so the alarm reset page carries the menu's
        ' NodeData1 link beside its own Reset All button.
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
        ' After the right password the session lands back on the full address, with its query
        ' string unchanged.
        Assert.EndsWith("Graph_BTRS_WBM.aspx?SID=7&NID=40,41&SD=12/13/2026&ED=12/14/2026", web.Url)
        Assert.Contains("Signed in as master", web.Html)
    End Sub

    <Fact>
    Public Sub PagesServeABrowserThatSendsNoLanguage()
        Db.Clear()
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units) VALUES " &
                   "(2, 2, 'UPS', 'UPS', 'Bank 2', 'A'), (11, 11, 'UPS', 'UPS', 'UPS1_Bank1_Bat1', 'mV')")
        Db.AddNode(100, 100, "WFM", "Freezer 100")
        Db.AddRows("WTRReadings", "Reading1", (2, "2024-03-05 12:00", 20D), (100, "2024-03-05 10:00", 1.5D))
        Db.Execute("INSERT INTO dbo.Diagnostic (NodeID, Timestamp, Sequence, RSSI0) VALUES (11, @p0, 1, 30)", New DateTime(2024, 3, 5, 10, 0, 0))
        ' Language is set to Nothing for the whole session. The table and the two graph pages
        ' below must each still give their normal output.
        Dim web As New WebSession() With {.Language = Nothing}
        web.Get("Table_UPSCurrent.2.aspx?DataType=WBC")
        web.Post("Update_Button", GraphPageTests.Window("2"))
        ' Reading 20 prints with four decimals.
        Assert.Contains(">20.0000</td>", web.Html)
        web.Get("Graph_BTRS_WBM.aspx")
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "master"}, {"Password_TextBox", "master"}})
        ' Node 11's single Diagnostic row yields two series, Sequence then RSSI.
        web.Post("Add_Button", GraphPageTests.Window("11"))
        Assert.Equal("WBM Node Sequence/RSSI Status Graph: 11-UPS1_Bank1_Bat1_Sequence, 11-UPS1_Bank1_Bat1_RSSI", GraphPageTests.ChartText(web.Html))
        ' Window returns a new dictionary on each call, so adding the temperature box here affects
        ' no other post.
        Dim choice = GraphPageTests.Window("100")
        choice("Temperature_CheckBox") = "on"
        web.Get("Graph_Diagnostic_WFM.aspx")
        web.Post("Add_Button", choice)
        Assert.Equal("WFM Node Packet Graph: 100-Freezer 100", GraphPageTests.ChartText(web.Html))
    End Sub

End Class
