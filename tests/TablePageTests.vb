Imports System.Globalization

''' <summary>The history and readings tables: the rows of the chosen nodes in the chosen window, and their exports.</summary>
Public Class TablePageTests

    ''' <summary>
    ''' Invariant parsing makes the year-first texts of the setup parse the same under any machine
    ''' culture.
    ''' </summary>
    Private Shared Function At(ByVal text As String) As DateTime
        Return DateTime.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AddAlarmHistory()
        Db.Clear()
        Db.AddNode(1, 1, "TALVITRA", "Freezer A", -30, -10) : Db.AddNode(2, 2, "WTR", "Freezer B", -30, -10) : Db.AddNode(3, 3, "TALVITRA", "Freezer C", -30, -10)
        ' All three nodes have limits of -30 and -10. Node 1 reads -5 at 10:00 (above), -20 at
        ' 11:00 (inside) and -2 at 15:00, after a 13:00 window end. Node 2 reads -40 at 12:00
        ' (below), and node 3 reads -1 at 10:30.
        For Each r In {(1, "2024-03-05 10:00", -5D), (1, "2024-03-05 11:00", -20D), (2, "2024-03-05 12:00", -40D), (3, "2024-03-05 10:30", -1D), (1, "2024-03-05 15:00", -2D)}
            Db.Execute("INSERT INTO dbo.Readings (NodeID, Timestamp, Reading) VALUES (@p0, @p1, @p2)", r.Item1, At(r.Item2), r.Item3)
            ' Each reading gets a health row with the same timestamp and battery 77.
            Db.Execute("INSERT INTO dbo.Node_Status_and_Health (NodeID, Timestamp, BatteryStatus) VALUES (@p0, @p1, 77)", r.Item1, At(r.Item2))
        Next
    End Sub

    ''' <summary>
    ''' Collects, in page order, the cells whose text starts with the test day, which are the
    ''' timestamp cells of the listed rows.
    ''' </summary>
    Private Shared Function Timestamps(ByVal html As String) As String()
        Return Text.RegularExpressions.Regex.Matches(html, "<td[^>]*>(3/5/2024 [^<]*)</td>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub AlarmHistoryListsTheExcursionsOfTheChosenNodesAndExportsThem()
        AddAlarmHistory()
        Dim web As New WebSession()
        web.Get("AlarmHistory.aspx")
        Assert.Contains(">2-Freezer B</option>", web.Html)
        web.Post("Update_Button", GraphPageTests.Window("1,2"))
        ' For nodes 1 and 2, only the excursions inside 9:00 to 13:00 are listed, newest first:
        ' node 2 at 12:00, then node 1 at 10:00. Node 1's -20 is inside the limits, and its 15:00
        ' reading is outside the window.
        Assert.Equal({"3/5/2024 12:00:00 PM", "3/5/2024 10:00:00 AM"}, Timestamps(web.Html))
        ' Column 1 is the node ID. Index 7 holds the reading at two decimals, and index 10 is TRUE
        ' for this excursion.
        Assert.Equal("-40.00", Row(web.Html, "2", 1)(7))
        Assert.Equal("TRUE", Row(web.Html, "2", 1)(10))

        web.Post("Export_Button", GraphPageTests.Window("1,2"))
        Assert.Contains("AlarmTableHistory_TALVITRA.xls", web.Headers("Content-Disposition"))
        Dim lines = web.Html.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("Timestamp" & vbTab & "NodeID" & vbTab & "description", lines(0))
        ' The header plus the two listed rows.
        Assert.Equal(3, lines.Length)
        Assert.Contains(vbTab & "Freezer B" & vbTab, lines(1))
    End Sub

    <Fact>
    Public Sub NodesAndDaysArePickedFromTheListTheCheckBoxAndTheMenu()
        AddAlarmHistory()
        Dim web As New WebSession()
        web.Get("AlarmHistory.aspx")
        ' Picking a list item, posted with the list as event target, appends the item's ID to the
        ' node box: first 2, then 2,3.
        web.Post(Nothing, New Dictionary(Of String, String) From {{"StartNodeID_DropDownList", "2-Freezer B"}}, "StartNodeID_DropDownList")
        Assert.Contains("value=""2""", web.Html)
        web.Post(Nothing, New Dictionary(Of String, String) From {{"StartNodeID_DropDownList", "3-Freezer C"}}, "StartNodeID_DropDownList")
        Assert.Contains("value=""2,3""", web.Html)
        ' The Add button appends the chosen node without looking for it in the list.
        web.Post("AddNode_Button")
        Assert.Contains("value=""2,3,3""", web.Html)
        web.Post(Nothing, New Dictionary(Of String, String) From {{"AllNodes_CheckBox", "on"}}, "AllNodes_CheckBox")
        ' The all-nodes box replaces the list with every node ID in order.
        Assert.Contains("value=""1,2,3""", web.Html)
        ' The menu posts the index of its item; the second is "7" days.
        web.Post(Nothing, New Dictionary(Of String, String) From {{"EndDT_TextBox", "3/12/2024"}}, "Menu1", "1")
        ' With the end typed, the 7-day menu item sets the start seven days earlier.
        Assert.Contains("value=""3/5/2024""", web.Html)
        ' A start typed after the click un-selects the day count, and Update lists the new window.
        web.Post("Update_Button", GraphPageTests.Window("1,2,3", "3/4/2024"))
        ' The wider window adds node 3's 10:30 excursion of -1 between the other two.
        Assert.Equal({"3/5/2024 12:00:00 PM", "3/5/2024 10:30:00 AM", "3/5/2024 10:00:00 AM"}, Timestamps(web.Html))
    End Sub

    <Fact>
    Public Sub AnEmptyOrTrailingCommaNodeListClearsTheGrid()
        AddAlarmHistory()
        Dim web As New WebSession()
        web.Get("AlarmHistory.aspx")
        web.Post("Update_Button", GraphPageTests.Window("1,2"))
        Assert.Contains(">Freezer B</td>", web.Html)
        ' A trailing comma empties the grid rather than being ignored.
        web.Post("Update_Button", GraphPageTests.Window("1,2,"))
        Assert.DoesNotContain(">Freezer B</td>", web.Html)
        ' The grid is filled again so the empty list below is shown to clear a filled grid.
        web.Post("Update_Button", GraphPageTests.Window("1,2"))
        web.Post("Update_Button", GraphPageTests.Window(""))
        Assert.DoesNotContain(">Freezer B</td>", web.Html)
    End Sub

    <Fact>
    Public Sub WstmTableListsTheReadingsOfTheChosenDevicesAndExportsThem()
        Db.Clear(";WSTM")
        For Each device In {5, 6}
            Db.Execute("INSERT INTO dbo.DeviceInfo (DeviceID, Name) VALUES (@p0, @p1)", device, "Trap " & device)
            Db.AddNode(device * 10, device, "WSTM", "Trap " & device)
        Next
        ' Nodes 50 and 60 belong to devices 5 and 6. The last row falls on the next day.
        Db.AddRows("WTRReadings", "Reading3", (50, "2024-03-05 10:00", 150D), (50, "2024-03-05 11:00", 151D), (60, "2024-03-05 10:30", 160D), (50, "2024-03-06 10:00", 152D))
        Dim web As New WebSession()
        web.Get("Table_ST.aspx")
        Assert.Contains(">6-Trap 6</option>", web.Html)
        web.Post("Update_Button", GraphPageTests.Window("5"))
        ' Rows are found by their timestamp in column 1. Column 2 is Reading3 at four decimals.
        Assert.Equal({"151.0000", "150.0000"}, {Row(web.Html, "3/5/2024 11:00:00 AM", 1)(2), Row(web.Html, "3/5/2024 10:00:00 AM", 1)(2)})
        Assert.DoesNotContain("160.0000", web.Html)
        Assert.DoesNotContain("152.0000", web.Html)
        ' A window without readings empties the table.
        web.Post("Update_Button", GraphPageTests.Window("5", "3/7/2024", "3/7/2024"))
        Assert.DoesNotContain("151.0000", web.Html)

        ' The default one-day window for both devices holds 150, 151 and 160; with the header that
        ' makes four lines.
        web.Post("Export_Button", GraphPageTests.Window("5,6"))
        Assert.Contains("TableHistory_WSTM.xls", web.Headers("Content-Disposition"))
        Assert.StartsWith("DeviceID" & vbTab & "TimeStamp" & vbTab & "InletTemp", web.Html)
        Assert.Equal(4, web.Html.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)

        ' A month of both devices, a reading every 10 minutes (4,266 of each from 4/1 9:00 on):
        ' the page that lists them posts back to Export and to a further Update.
        Db.AddRows("WTRReadings", "Reading3", Enumerable.Range(0, 2 * 30 * 144).Select(Function(i) (50 + 10 * (i Mod 2), At("2024-04-01").AddMinutes(10 * (i \ 2)).ToString("s"), 150D)).ToArray())
        web.Get("Table_ST.aspx")
        web.Post("Update_Button", GraphPageTests.Window("5,6", "4/1/2024", "5/1/2024"))
        Dim page = web.Html
        ' One row per reading for both devices: 8532.
        Assert.Equal(2 * 4266, Text.RegularExpressions.Regex.Matches(page, "<tr><td").Count)
        web.Post("Export_Button", GraphPageTests.Window("5,6", "4/1/2024", "5/1/2024"))
        Assert.Equal(1 + 2 * 4266, web.Html.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' Restores the large listing as the current page, so the next Update posts back from it
        ' rather than from the export.
        web.Html = page
        web.Post("Update_Button", GraphPageTests.Window("5,6", "4/2/2024", "4/2/2024"))
        ' One day from 9:00 to 13:00 at 10-minute steps, both ends included, gives 25 readings per
        ' device.
        Assert.Equal(2 * 25, Text.RegularExpressions.Regex.Matches(web.Html, "<tr><td").Count)
    End Sub

    <Fact>
    Public Sub APickedNodeIsAddedBesideALongerIdThatHoldsItsDigits()
        Db.Clear()
        Db.AddNode(2, 2, "TALVITRA", "Freezer")
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units) VALUES " &
                   "(3, 3, 'UPS', 'UPS', 'Bank 3', 'A'), (4, 4, 'UPS', 'UPS', 'UPS1_Bank1_Bat4', 'mV')")
        Db.AddNode(5, 5, "WFM", "Freezer 5")
        Db.Execute("INSERT INTO dbo.DeviceInfo (DeviceID, Name) VALUES (6, 'Trap 6')")
        Dim web As New WebSession()
        web.Get("Graph_BTRS_WBM.aspx")
        ' Signs in first, because Graph_BTRS_WBM needs it.
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "master"}, {"Password_TextBox", "master"}})
        For Each page In {("AlarmHistory.aspx", "2-Freezer"), ("Table_UPSCurrent.aspx", "3-Bank 3"), ("Table_UPSCurrent.2.aspx?DataType=WBC", "3-Bank 3"),
                          ("Graph_UPSCurrent.aspx", "3-Bank 3"), ("Graph_BTRS_WBM.aspx", "4-UPS1_Bank1_Bat4"), ("Graph_Diagnostic_WFM.aspx", "5-Freezer 5"),
                          ("WSTM_PACKET_Reading_Graph.aspx", "6-Trap 6")}
            Dim id = page.Item2.Split("-"c)(0)
            web.Get(page.Item1)
            ' The box already holds 1 followed by the ID, such as 13 for node 3. Picking node 3
            ' must still append it, giving 13,3, on every page.
            web.Post(Nothing, New Dictionary(Of String, String) From {{"SelectedNodeID_TextBox", "1" & id}, {"StartNodeID_DropDownList", page.Item2}}, "StartNodeID_DropDownList")
            ' The page name is the failure message, so a failure shows which page it came from.
            Assert.True(web.Html.Contains("value=""1" & id & "," & id & """"), page.Item1)
        Next
    End Sub

    Private Shared Sub AddBankCurrents()
        Db.Clear(";WBC")
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units, LCL, UCL) VALUES " &
                   "(1, 1, 'UPS', 'UPS', 'Bank 1', 'A', 5, 50), (2, 2, 'UPS', 'UPS', 'Bank 2', 'A', 5, 50)")
        ' With limits of 5 and 50, node 1's 60 is above and its 2 below. Node 2's 20 is inside,
        ' and its 21 falls on the next day.
        Db.AddRows("WTRReadings", "Reading1", (1, "2024-03-05 10:00", 60D), (1, "2024-03-05 11:00", 2D), (2, "2024-03-05 12:00", 20D), (2, "2024-03-06 12:00", 21D))
    End Sub

    <Fact>
    Public Sub BankCurrentTableShowsTheLimitStatusAndExportsIt()
        AddBankCurrents()
        Dim web As New WebSession()
        web.Get("Table_UPSCurrent.aspx")
        web.Post("Update_Button", GraphPageTests.Window("1,2"))
        ' The status cell follows the NodeID, timestamp, value and description cells.
        Assert.Equal({"1", "3/5/2024 10:00:00 AM", "60.0000", "Bank 1", "Upper Ctrl Limit"}, Row(web.Html, "3/5/2024 10:00:00 AM", 1))
        Assert.Equal("Lower Ctrl Limit", Row(web.Html, "3/5/2024 11:00:00 AM", 1)(4))
        ' An in-limit reading gets an empty status.
        Assert.Equal("", Row(web.Html, "3/5/2024 12:00:00 PM", 1)(4))
        Assert.DoesNotContain("21.0000", web.Html)

        web.Post("Export_Button", GraphPageTests.Window("1,2"))
        Assert.Contains("UPSCurrentTableHistory.xls", web.Headers("Content-Disposition"))
        Assert.StartsWith("NodeID" & vbTab & "TimeStamp" & vbTab & "Bank Current(A)" & vbTab & "Description" & vbTab & "Bank Current(A)Status", web.Html)
        Assert.Contains("Upper Ctrl Limit", web.Html)
    End Sub

    <Fact>
    Public Sub BankCurrentTableOfTheDataTypePageListsAndExportsTheRows()
        AddBankCurrents()
        Dim web As New WebSession()
        web.Get("Table_UPSCurrent.2.aspx?DataType=WBC")
        Assert.Contains(">2-Bank 2</option>", web.Html)
        web.Post("Update_Button", GraphPageTests.Window("2"))
        ' This page lists four cells per row, with no status column.
        Assert.Equal({"2", "3/5/2024 12:00:00 PM", "20.0000", "Bank 2"}, Row(web.Html, "3/5/2024 12:00:00 PM", 1))
        Assert.DoesNotContain("60.0000", web.Html)

        web.Post("Export_Button", GraphPageTests.Window("1,2"))
        Assert.Contains("UPSCurrentTableHistory.xls", web.Headers("Content-Disposition"))
        Assert.StartsWith("NodeID" & vbTab & "TimeStamp" & vbTab & "Bank Current(A)" & vbTab & "Description", web.Html)
        ' The header plus the three in-window rows of nodes 1 and 2.
        Assert.Equal(4, web.Html.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

End Class
