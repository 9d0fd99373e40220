Imports System.Text.RegularExpressions

''' <summary>The graph pages: one series per chosen node drawn from the rows, the export, the report picture.</summary>
Public Class GraphPageTests

    ''' <summary>The form values of a node list and a window from 9:00 to 13:00 (tooltips on, where the page has them).</summary>
    Public Shared Function Window(ByVal nodes As String, Optional ByVal startDay As String = "3/5/2024", Optional ByVal endDay As String = "3/5/2024") As Dictionary(Of String, String)
        ' Keys are the form field names a post fills. Both days default to the same day, so the
        ' window runs from 9:00 to 13:00 of one day. Passing a start day later than the end day
        ' builds the date-message case.
        Return New Dictionary(Of String, String) From {
            {"SelectedNodeID_TextBox", nodes}, {"StartDT_TextBox", startDay}, {"StartTime_DropDownList", "9:00"},
            {"EndDT_TextBox", endDay}, {"EndTime_DropDownList", "13:00"}, {"Tooltip_CheckBox", "on"}}
    End Function

    ''' <summary>The chart's alternative text: its title and the names of its series.</summary>
    Public Shared Function ChartText(ByVal html As String) As String
        ' Takes the alt attribute of the first img whose id ends in Chart1 and decodes its
        ' entities. With no such image the failed match gives an empty group value, so the result
        ' is an empty string, not an exception.
        Return Net.WebUtility.HtmlDecode(Regex.Match(html, "<img id=""[^""]*Chart1"" alt=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The tooltips of the chart's points.</summary>
    Public Shared Function Tips(ByVal html As String) As String()
        ' Gives one entry per area tag that carries a title, in page order, so its length counts
        ' the drawn points that have tooltips.
        Return Regex.Matches(html, "<area [^>]*title=""([^""]*)""").Cast(Of Match).Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    ''' <summary>Where the chart's points are: the coordinates "x,y,r" of their tooltip areas.</summary>
    Public Shared Function Spots(ByVal html As String) As String()
        Return Regex.Matches(html, "<area [^>]*coords=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Node 3 and node 2's next-day reading are the rows a 1,2 window must leave out. Of the five
    ''' rows, only 11.5, 12.5 and 21.5 fall on chosen nodes inside 9:00 to 13:00.
    ''' </summary>
    Private Shared Sub AddBankCurrents()
        Db.Clear(";WBC")
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units) VALUES " &
                   "(1, 1, 'UPS', 'UPS', 'Bank 1', 'A'), (2, 2, 'UPS', 'UPS', 'Bank 2', 'A'), (3, 3, 'UPS', 'UPS', 'Bank 3', 'A')")
        Db.AddRows("WTRReadings", "Reading1", (1, "2024-03-05 10:00", 11.5D), (1, "2024-03-05 11:00", 12.5D), (2, "2024-03-05 10:30", 21.5D),
                (3, "2024-03-05 10:30", 31.5D), (2, "2024-03-06 10:30", 99D))
    End Sub

    <Fact>
    Public Sub BankCurrentGraphDrawsOneSeriesPerChosenNodeAndExportsTheRows()
        AddBankCurrents()
        Dim web As New WebSession()
        web.Get("Graph_UPSCurrent.aspx")
        Assert.Contains(">3-Bank 3</option>", web.Html)
        web.Post("Add_Button", Window("1,2"))
        ' Series are named node ID, dash, description, and the title lists them in reverse of the
        ' posted order: 1,2 gives 2-Bank 2, 1-Bank 1.
        Assert.Equal("UPS Bank Current Graph: 2-Bank 2, 1-Bank 1", ChartText(web.Html))
        Dim points = Tips(web.Html)
        ' Two node-1 readings plus one node-2 reading.
        Assert.Equal(3, points.Length)
        Assert.Contains(points, Function(t) t.StartsWith("1-Bank 1") AndAlso t.EndsWith("Data= 12.5"))
        Assert.Contains(points, Function(t) t.StartsWith("2-Bank 2") AndAlso t.EndsWith("Data= 21.5"))

        ' The export is posted with the same window. Its file name is read from
        ' Content-Disposition, and its body must hold exactly the rows the chart drew.
        web.Post("Export_Button", Window("1,2"))
        Assert.Contains("WBCGraphData.xls", web.Headers("Content-Disposition"))
        Assert.Contains("11.5", web.Html)
        Assert.Contains("21.5", web.Html)
        Assert.DoesNotContain("31.5", web.Html)
        Assert.DoesNotContain("99", web.Html)
    End Sub

    <Fact>
    Public Sub BankCurrentGraphShowsTheDateMessageForAStartAfterTheEnd()
        AddBankCurrents()
        Dim web As New WebSession()
        web.Get("Graph_UPSCurrent.aspx")
        web.Post("Add_Button", Window("1,2", "3/6/2024", "3/5/2024"))
        Assert.Contains("The start date must not be after the end date.", web.Html)
        ' Nothing follows the colon, so no series was added once the date check failed.
        Assert.Equal("UPS Bank Current Graph: ", ChartText(web.Html))
    End Sub

    <Fact>
    Public Sub BankCurrentReportWritesTheChartIntoTheReportFolderOnly()
        AddBankCurrents()
        Dim web As New WebSession()
        ' The file name joins SID and NID from the query string: SID=7 and NID=1-2 give
        ' NodeReading_7_1-2.png.
        Dim picture = IO.Path.Combine(AdminTests.RunDir, "C:", "wgrlog", "NodeReading_7_1-2.png")
        ' Deleting the file first means the read below proves this request wrote it. File.Delete
        ' does not throw when the file is absent.
        IO.File.Delete(picture)
        web.Get("Graph_UPSCurrent.aspx?CR=1&SID=7&NID=1-2&FP=" & Uri.EscapeDataString("C:\wgrlog") & "&SD=3/5/2024&ED=3/6/2024")
        Assert.Equal("UPS Bank Current Graph: 2-Bank 2, 1-Bank 1", ChartText(web.Html))
        ' ReadAllBytes throws if no picture was written, and the file's first four bytes must
        ' equal the listed values.
        Assert.Equal({&H89, &H50, &H4E, &H47}, IO.File.ReadAllBytes(picture).Take(4).Select(Function(b) CInt(b)))

        ' A folder outside the report folder gets no picture.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "talvitra-report-" & Guid.NewGuid().ToString("N"))
        ' The folder exists, so a missing picture comes from where the folder lies, not from a
        ' missing directory.
        IO.Directory.CreateDirectory(folder)
        web.Get("Graph_UPSCurrent.aspx?CR=1&SID=7&NID=1-2&FP=" & Uri.EscapeDataString(folder) & "&SD=3/5/2024&ED=3/6/2024")
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "NodeReading_7_1-2.png")))
    End Sub

    Private Shared Sub AddTraps()
        Db.Clear(";WSTM")
        For Each device In {5, 6, 7}
            Db.Execute("INSERT INTO dbo.DeviceInfo (DeviceID, Name) VALUES (@p0, @p1)", device, "Trap " & device)
            Db.AddNode(device * 10, device, "WSTM", "Trap " & device)
        Next
        ' Nodes are the device ID times ten (50, 60, 70), while lists and titles use the device
        ' ID. Choosing 5,6 draws node 50's two readings and node 60's one, three tooltips in all.
        Db.AddRows("WTRReadings", "Reading3", (50, "2024-03-05 10:00", 150D), (50, "2024-03-05 11:00", 151D), (60, "2024-03-05 10:30", 160D), (70, "2024-03-05 10:30", 170D))
    End Sub

    <Fact>
    Public Sub WstmPacketGraphDrawsOneSeriesPerChosenDevice()
        AddTraps()
        Dim web As New WebSession()
        web.Get("WSTM_PACKET_Reading_Graph.aspx")
        Assert.Contains(">7-Trap 7</option>", web.Html)
        web.Post("Update_Button", Window("5,6"))
        Assert.Equal("WSTM Node Packet Graph: 6-Trap 6, 5-Trap 5", ChartText(web.Html))
        Assert.Equal(3, Tips(web.Html).Length)

        ' Over two days, a reading of the second day lies inside the picture, as the first day's do.
        Db.AddRows("WTRReadings", "Reading3", (50, "2024-03-06 12:00", 152D))
        ' Device 5 alone over two days: its two first-day readings plus the one just added.
        web.Post("Update_Button", Window("5", "3/5/2024", "3/6/2024"))
        Assert.Equal(3, Spots(web.Html).Length)
        Assert.All(Spots(web.Html), Sub(spot) Assert.InRange(CInt(spot.Split(","c)(0)), 0, 900))
    End Sub

    <Fact>
    Public Sub WstmPacketReportDrawsTheDevicesOfTheQueryString()
        AddTraps()
        Dim web As New WebSession()
        ' The report takes its devices from NID as a comma list and, like the form, titles them in
        ' reverse order.
        web.Get("WSTM_PACKET_Reading_Graph.aspx?CR=1&SID=1&NID=6,7&SD=3/5/2024&ED=3/6/2024")
        Assert.Equal("WSTM Node Packet Graph: 7-Trap 7, 6-Trap 6", ChartText(web.Html))
    End Sub

End Class
