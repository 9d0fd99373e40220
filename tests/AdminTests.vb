''' <summary>Admin: the sign-in gate, the device types, the data purge and the log files.</summary>
Public Class AdminTests

    ''' <summary>
    ''' Requests Admin.aspx while signed out, checks that it lands on the login page with a
    ''' ReturnUrl, posts the operator credentials and checks that the login sends it back to
    ''' Admin.aspx. The returned session therefore holds the admin page's HTML and form fields,
    ''' ready for the next post.
    ''' </summary>
    Private Shared Function SignedIn() As WebSession
        Dim web As New WebSession()
        web.Get("Admin.aspx")
        Assert.Contains("login.aspx?ReturnUrl=", web.Url)
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "operator"}, {"Password_TextBox", "operator"}})
        Assert.EndsWith("Admin.aspx", web.Url)
        Return web
    End Function

    ''' <summary>
    ''' The RUN_DIR environment variable wins when set; otherwise the relative ../../run is used.
    ''' The landing-page checks below read wgrlog/default.aspx by combining this folder with "C:".
    ''' </summary>
    Friend Shared ReadOnly RunDir As String = If(Environment.GetEnvironmentVariable("RUN_DIR"), "../../run")

    <Fact>
    Public Sub SavingDeviceTypesStoresTheListShowsTheirTabsAndWritesTheLandingPage()
        ' The device list starts as "TALVITRA/WTR" alone, so only that tab should show before the
        ' update.
        Db.Clear("TALVITRA/WTR")
        Dim web = SignedIn()
        Assert.Contains(">Diagnostic Data-TALVITRA/WTR</a>", web.Html)
        Assert.DoesNotContain(">Diagnostic Data-WFM</a>", web.Html)
        Dim fields = web.FormFields()
        ' Every item of the checkbox list is set to Nothing first, so the post carries only the
        ' two items set afterwards, 1 (WFM) and 3 (WBM).
        Dim boxes = fields.Keys.Where(Function(k) k.Contains("DeviceType_CheckBoxList")).ToList()
        Dim values As New Dictionary(Of String, String)
        For Each box In boxes
            values(box) = Nothing
        Next
        values(web.FieldName("DeviceType_CheckBoxList$1")) = "WFM"
        values(web.FieldName("DeviceType_CheckBoxList$3")) = "WBM"
        web.Post("Update_Button", values)
        ' The checked types are stored in SiteSettings.Modem_PhoneNum, each prefixed with a
        ' semicolon and kept in list order: items 1 and 3 give ";WFM;WBM".
        Assert.Equal(";WFM;WBM", Db.Query("SELECT Modem_PhoneNum FROM dbo.SiteSettings").Rows(0)(0))
        Assert.EndsWith("Admin.aspx", web.Url)
        Assert.Contains(">Diagnostic Data-WFM</a>", web.Html)
        Assert.Contains(">Diagnostic Data-WBM</a>", web.Html)
        Assert.DoesNotContain(">Diagnostic Data-WSTM</a>", web.Html)
        Assert.DoesNotContain(">Diagnostic Data-TALVITRA/WTR</a>", web.Html)
        ' WFM is the first checked type, so the landing link is Default_Freezer.aspx. WSTM is
        ' unchecked, so no Default_ST link appears.
        Assert.Contains("href=""Default_Freezer.aspx""", web.Html)
        Assert.DoesNotContain("href=""Default_ST.aspx""", web.Html)
        Assert.Contains("Response.Redirect(""Default_Freezer.aspx"")", IO.File.ReadAllText(IO.Path.Combine(RunDir, "C:", "wgrlog", "default.aspx")))

        ' The first type checked, TALVITRA/WTR here, names the landing page.
        values(web.FieldName("DeviceType_CheckBoxList$1")) = Nothing : values(web.FieldName("DeviceType_CheckBoxList$3")) = Nothing
        values(web.FieldName("DeviceType_CheckBoxList$0")) = "TALVITRA/WTR"
        values(web.FieldName("DeviceType_CheckBoxList$2")) = "WSTM"
        web.Post("Update_Button", values)
        Assert.Equal(";TALVITRA/WTR;WSTM", Db.Query("SELECT Modem_PhoneNum FROM dbo.SiteSettings").Rows(0)(0))
        Assert.Contains("Response.Redirect(""Default_TALVITRA.aspx"")", IO.File.ReadAllText(IO.Path.Combine(RunDir, "C:", "wgrlog", "default.aspx")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheReadingsAndDiagnosticsOfTheRangeOnly()
        ' The three times straddle the deleted day: 23:00 on the 4th, 10:00 on the 5th and 10:00
        ' on the 6th, each in both Readings and Diagnostic.
        Db.Clear()
        For Each time In {"2024-03-04 23:00", "2024-03-05 10:00", "2024-03-06 10:00"}
            Dim at = DateTime.Parse(time, Globalization.CultureInfo.InvariantCulture)
            Db.Execute("INSERT INTO dbo.Readings (NodeID, Timestamp, Reading) VALUES (1, @p0, 1)", at)
            Db.Execute("INSERT INTO dbo.Diagnostic (NodeID, Timestamp, Sequence, RSSI0) VALUES (1, @p0, 1, 20)", at)
        Next
        Dim web = SignedIn()
        ' The range runs from the start of 5 March to 11:59 PM on 5 March. Only the 10:00 rows on
        ' the 5th fall inside it, so days 4 and 6 must be left in each table.
        web.Post("Delete_Button", New Dictionary(Of String, String) From {{"StartDT_TextBox", "3/5/2024"}, {"EndDT_TextBox", "3/5/2024 11:59 PM"}})
        For Each table In {"Readings", "Diagnostic"}
            Dim left = Db.Query("SELECT Timestamp FROM dbo." & table & " ORDER BY Timestamp").Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).Day).ToArray()
            Assert.Equal({4, 6}, left)
        Next
    End Sub

    <Fact>
    Public Sub TheSitesLogFilesAreListedAndShown()
        Dim web = SignedIn()
        ' Takes the value of the first ListBox1 option that ends in TALVITRAWebApp.txt. The full
        ' path is then asserted, so an option under another folder fails the test.
        Dim item = Text.RegularExpressions.Regex.Match(web.Html, "<option value=""([^""]*TALVITRAWebApp.txt)""").Groups(1).Value
        Assert.Equal("C:\TALVITRALog\TALVITRAWebApp.txt", item)
        web.Post("Button7", New Dictionary(Of String, String) From {{"ListBox1", item}})
        ' The shown file holds a tab-separated line naming Admin.aspx and the method it left,
        ' written when the page was loaded by SignedIn.
        Assert.Contains("Admin.aspx" & vbTab & "Exit GetSiteDetail()", web.Html)
    End Sub

End Class
