Imports System.Text.RegularExpressions

''' <summary>The diagnostic graphs of WBM batteries, UPS and WFM freezers.</summary>
Public Class DiagnosticGraphTests

    ''' <summary>
    ''' Sets the device list to ";WBM" and adds three UPS nodes, 11 to 13, whose descriptions follow
    ''' UPSn_Bankn_Batn. The UPS page's lists are built from these: choosing UPS1, Bank1 and Bat2
    ''' below picks node 12.
    ''' </summary>
    Private Shared Sub AddBatteries()
        Db.Clear(";WBM")
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units) VALUES " &
                   "(11, 11, 'UPS', 'UPS', 'UPS1_Bank1_Bat1', 'mV'), (12, 12, 'UPS', 'UPS', 'UPS1_Bank1_Bat2', 'mV'), (13, 13, 'UPS', 'UPS', 'UPS1_Bank2_Bat1', 'mV')")
    End Sub

    <Fact>
    Public Sub SequenceGraphAdmitsOnlyMasterAndDrawsSequenceAndRssiOfTheChosenNodes()
        AddBatteries()
        ' Diagnostic rows (node, time, Sequence, RSSI0): node 11 has two, nodes 12 and 13 have one
        ' each.
        For Each r In {(11, "2024-03-05 10:00", 1, 30), (11, "2024-03-05 11:00", 2, 31), (12, "2024-03-05 10:30", 7, 40), (13, "2024-03-05 10:30", 9, 50)}
            Db.Execute("INSERT INTO dbo.Diagnostic (NodeID, Timestamp, Sequence, RSSI0) VALUES (@p0, @p1, @p2, @p3)",
                       r.Item1, DateTime.Parse(r.Item2, Globalization.CultureInfo.InvariantCulture), r.Item3, r.Item4)
        Next
        Dim web As New WebSession()
        web.Get("Graph_BTRS_WBM.aspx")
        Assert.Contains("login.aspx?ReturnUrl=", web.Url)
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "operator"}, {"Password_TextBox", "operator"}})
        web.Get("Graph_BTRS_WBM.aspx")
        ' Signed in as operator, the page still redirects to login. Only the master account
        ' reaches the sequence graph.
        Assert.Contains("login.aspx?ReturnUrl=", web.Url)
        web.Post("Login_Button", New Dictionary(Of String, String) From {{"UserName_TextBox", "master"}, {"Password_TextBox", "master"}})
        Assert.EndsWith("Graph_BTRS_WBM.aspx", web.Url)
        Assert.Contains(">13-UPS1_Bank2_Bat1</option>", web.Html)
        web.Post("Add_Button", GraphPageTests.Window("11,12"))
        ' The title names nodes last-chosen first (12 before 11): all Sequence series, then all
        ' RSSI series.
        Assert.Equal("WBM Node Sequence/RSSI Status Graph: 12-UPS1_Bank1_Bat2_Sequence, 11-UPS1_Bank1_Bat1_Sequence, 12-UPS1_Bank1_Bat2_RSSI, 11-UPS1_Bank1_Bat1_RSSI",
                     GraphPageTests.ChartText(web.Html))
        ' Reset Zoom builds the chart again in the same request; its points stay where they were.
        Dim spots = GraphPageTests.Spots(web.Html)
        web.Post("ResetZoom_Button", GraphPageTests.Window("11,12"))
        Assert.Equal(spots, GraphPageTests.Spots(web.Html))
        ' With CR=1 the node and date range come from the query string, so the chart is drawn on a
        ' plain GET for node 13 alone.
        web.Get("Graph_BTRS_WBM.aspx?CR=1&SID=1&NID=13&SD=3/5/2024&ED=3/6/2024")
        Assert.Equal("WBM Node Sequence/RSSI Status Graph: 13-UPS1_Bank2_Bat1_Sequence, 13-UPS1_Bank2_Bat1_RSSI", GraphPageTests.ChartText(web.Html))
    End Sub

    <Fact>
    Public Sub UpsPacketGraphDrawsTheChosenBatteriesAndExportsThem()
        AddBatteries()
        For Each r In {(11, "2024-03-05 10:00", 2100D), (12, "2024-03-05 10:30", 2200D), (13, "2024-03-05 11:00", 2300D)}
            Db.Execute("INSERT INTO dbo.WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3) VALUES (@p0, @p1, @p2, 25, 4)",
                       r.Item1, DateTime.Parse(r.Item2, Globalization.CultureInfo.InvariantCulture), r.Item3)
        Next
        Dim web As New WebSession()
        web.Get("Graph_Diagnostic_UPS.aspx")
        ' Bank2 is offered because node 13's description contains it.
        Assert.Contains("<option value=""Bank2"">", web.Html)
        Dim choice = GraphPageTests.Window(Nothing)
        ' Without the node text box, the choice comes from the UPS, bank and battery lists.
        choice.Remove("SelectedNodeID_TextBox")
        choice("UPS_DropDownList") = "UPS1" : choice("Bank_DropDownList") = "Bank1" : choice("Battery_ListBox") = "Bat2"
        web.Post("Add_Button", choice)
        Assert.Equal("WBM Node Packet Graph: 12-UPS1_Bank1_Bat2", GraphPageTests.ChartText(web.Html))
        ' With bank ALL, every battery of UPS1 is drawn, including Bat1 of both banks, even though
        ' Bat2 is still selected.
        choice("Bank_DropDownList") = "ALL"
        web.Post("Add_Button", choice)
        Assert.Equal("WBM Node Packet Graph: 13-UPS1_Bank2_Bat1, 12-UPS1_Bank1_Bat2, 11-UPS1_Bank1_Bat1", GraphPageTests.ChartText(web.Html))
        choice("Temperature_CheckBox") = "on" : choice("Resistance_CheckBox") = "on"
        web.Post("Add_Button", choice)
        Assert.Contains("12-UPS1_Bank1_Bat2_Temperature", GraphPageTests.ChartText(web.Html))
        Assert.Contains("13-UPS1_Bank2_Bat1_Resistance", GraphPageTests.ChartText(web.Html))

        ' The export reads the dates without their hours.
        choice("EndDT_TextBox") = "3/6/2024"
        ' The export is an attachment named WBMGraphData.xls with tab-separated columns. The 2300
        ' from node 13 shows that the ALL choice carries into the export.
        web.Post("Export_Button", choice)
        Assert.Contains("WBMGraphData.xls", web.Headers("Content-Disposition"))
        Assert.Contains("Voltage(mV)" & vbTab & "Temperature(C)" & vbTab & "Resistance(mOhms)", web.Html)
        Assert.Contains("2300", web.Html)

        ' The WBM landing page Admin names lists each battery's latest reading.
        web.Get("Default_UPS.aspx")
        ' The landing row holds node, description, latest time as MM/dd/yyyy HH:mm:ss and the
        ' reading to four decimals.
        Assert.Contains("<td>13</td><td>UPS1_Bank2_Bat1</td><td>03/05/2024 11:00:00</td><td>2300.0000</td>", web.Html)
    End Sub

    ''' <summary>
    ''' Each freezer device N gets its own node, "Freezer N", plus three nodes N+1 to N+3 named HS,
    ''' Temp and Door. Readings go only to the device nodes, with Reading5 carrying the per-packet
    ''' value: two packets for 100 and one each for 200 and 300.
    ''' </summary>
    Private Shared Sub AddFreezers()
        Db.Clear(";WFM")
        For Each device In {100, 200, 300}
            Db.AddNode(device, device, "WFM", "Freezer " & device) : Db.AddNode(device + 1, device, "WFM", "HS")
            Db.AddNode(device + 2, device, "WFM", "Temp") : Db.AddNode(device + 3, device, "WFM", "Door")
        Next
        For Each r In {(100, "2024-03-05 10:00", -20D), (100, "2024-03-05 11:00", -21D), (200, "2024-03-05 10:30", -18D), (300, "2024-03-05 10:30", -15D)}
            Db.Execute("INSERT INTO dbo.WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading4, Reading5) VALUES (@p0, @p1, 1.5, 2.5, 0, @p2)",
                       r.Item1, DateTime.Parse(r.Item2, Globalization.CultureInfo.InvariantCulture), r.Item3)
        Next
    End Sub

    <Fact>
    Public Sub WfmPacketGraphDrawsTheChosenFreezersAndExportsThem()
        AddFreezers()
        Dim web As New WebSession()
        web.Get("Graph_Diagnostic_WFM.aspx")
        Assert.Contains(">300-Freezer 300</option>", web.Html)
        Dim choice = GraphPageTests.Window("100,200")
        choice("Temperature_CheckBox") = "on"
        web.Post("Add_Button", choice)
        ' Freezer 200 was chosen second and is listed first.
        Assert.Equal("WFM Node Packet Graph: 200-Freezer 200, 100-Freezer 100", GraphPageTests.ChartText(web.Html))
        ' Three tips match the three packets of the chosen freezers: two of 100 and one of 200.
        ' Freezer 300 is not chosen.
        Assert.Equal(3, GraphPageTests.Tips(web.Html).Length)

        ' Each reading box adds its series. On the log scale a packet without that reading is left
        ' out, not the whole freezer.
        Db.Execute("INSERT INTO dbo.WTRReadings (NodeID, Timestamp, Reading2, Reading4, Reading5) VALUES (100, @p0, 2.5, 1, -19)", New DateTime(2024, 3, 5, 12, 0, 0))
        choice("DoorSwitch_CheckBox") = "on" : choice("LS_CheckBox") = "on" : choice("Log_CheckBox") = "on"
        web.Post("Add_Button", choice)
        Assert.Contains("100-Freezer 100_DoorSwitch", GraphPageTests.ChartText(web.Html))
        Assert.Contains("100-Freezer 100_Lowstage Current", GraphPageTests.ChartText(web.Html))

        ' An end date of 3/6/2024 covers all of 5 March.
        choice("EndDT_TextBox") = "3/6/2024"
        web.Post("Export_Button", choice)
        Assert.Contains("WFMGraphData.xls", web.Headers("Content-Disposition"))
        Assert.Contains("LSCurrent" & vbTab & "HSCurrent" & vbTab & "DoorSwitch" & vbTab & "Temperature", web.Html)
        ' -18 belongs to chosen freezer 200, while -15 belongs to unchosen 300, so the export
        ' holds only the chosen freezers.
        Assert.Contains("-18", web.Html)
        Assert.DoesNotContain("-15", web.Html)
    End Sub

    <Fact>
    Public Sub ReportRequestsDrawFromTheQueryString()
        AddFreezers()
        Dim web As New WebSession()
        web.Get("Graph_Diagnostic_WFM.aspx?CR=1&SID=1&NID=200,300&SD=3/5/2024&ED=3/6/2024")
        Assert.Equal("WFM Node Packet Graph: 300-Freezer 300, 200-Freezer 200", GraphPageTests.ChartText(web.Html))
        AddBatteries()
        Db.Execute("INSERT INTO dbo.WTRReadings (NodeID, Timestamp, Reading1) VALUES (13, @p0, 2300)", New DateTime(2024, 3, 5, 11, 0, 0))
        ' AddBatteries cleared the freezer readings, so only node 13 has a packet. The range 1-255
        ' covers nodes 11 to 13, but only node 13 is drawn.
        web.Get("Graph_Diagnostic_UPS.aspx?CR=1&SID=1&NID=1-255&SD=3/5/2024&ED=3/6/2024")
        Assert.Equal("WBM Node Packet Graph: 13-UPS1_Bank2_Bat1", GraphPageTests.ChartText(web.Html))
    End Sub

End Class
