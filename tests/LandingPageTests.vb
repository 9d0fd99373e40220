''' <summary>The landing pages: the latest reading of each device with its status, the alarm button, the export.</summary>
Public Class LandingPageTests

    ''' <summary>
    ''' Writes a reading and a health row for the node at the same moment, age before now. Error_val
    ''' is always E7, which is why node 5's status below reads Error-E7.
    ''' </summary>
    Private Shared Sub Reading(ByVal nodeId As Integer, ByVal age As TimeSpan, ByVal value As Decimal, Optional ByVal battery As Integer = 80, Optional ByVal errors As String = "")
        Dim time = DateTime.Now - age
        Db.Execute("INSERT INTO dbo.Readings (NodeID, Timestamp, Reading, Errors, Error_val) VALUES (@p0, @p1, @p2, @p3, 'E7')", nodeId, time, value, errors)
        Db.Execute("INSERT INTO dbo.Node_Status_and_Health (NodeID, Timestamp, BatteryStatus) VALUES (@p0, @p1, @p2)", nodeId, time, battery)
    End Sub

    ''' <summary>
    ''' Reading2, battery and RSSI are fixed, so only Reading1, 3, 4 and 5 and the condition vary. A
    ''' missing condition is stored as DBNull.
    ''' </summary>
    Private Shared Sub Packet(ByVal nodeId As Integer, ByVal age As TimeSpan, ByVal r1 As Decimal, ByVal r3 As Decimal, ByVal r4 As Decimal, ByVal r5 As Decimal, Optional ByVal condition As String = Nothing)
        Db.Execute("INSERT INTO dbo.WTRReadings (NodeID, Timestamp, Reading1, Reading2, Reading3, Reading4, Reading5, BatteryStatus, RSSI, Condition) VALUES (@p0, @p1, @p2, 2.5, @p3, @p4, @p5, 80, 20, @p6)",
                   nodeId, DateTime.Now - age, r1, r3, r4, r5, If(condition, CObj(DBNull.Value)))
    End Sub

    ''' <summary>
    ''' Against the SampleRate of 60 that each setup writes, a reading this recent counts as
    ''' current, while one an hour old shows as Inactive or Offline.
    ''' </summary>
    Private Shared ReadOnly Recent As TimeSpan = TimeSpan.FromSeconds(10)
    Private Shared ReadOnly Old As TimeSpan = TimeSpan.FromHours(1)

    <Fact>
    Public Sub TalvitraGridShowsEachNodesStatusAndTheAlarmFollowsExcursions()
        Db.Clear()
        For id = 1 To 6
            Db.AddNode(id, id, "TALVITRA", "Freezer " & id, -30, -10)
        Next
        Db.Execute("UPDATE dbo.NodeSettings SET SampleRate = 60")
        ' One node per status. Node 1 reads -5, above the -10 passed to AddNode, so it shows Upper
        ' Ctl Limit. Node 2 is an hour old, node 3 has no reading, node 4 has battery 0, node 5
        ' has an error, and node 6 reads -20 inside the limits.
        Reading(1, Recent, -5) : Reading(2, Old, -20) : Reading(4, Recent, -20, 0) : Reading(5, Recent, -20, 80, "ERROR") : Reading(6, Recent, -20)
        Dim web As New WebSession()
        web.Get("Default_TALVITRA.aspx")
        Assert.Contains("Upper Ctl Limit", Row(web.Html, "1"))
        Assert.Contains("Inactive", Row(web.Html, "2"))
        Assert.Contains("No Data", Row(web.Html, "3"))
        Assert.Contains("Low Battery", Row(web.Html, "4"))
        Assert.Contains("Error-E7", Row(web.Html, "5"))
        Assert.Contains("OK", Row(web.Html, "6"))
        Assert.Equal("PeachPuff", RowColor(web.Html, "1"))
        ' The alarm is Lime though node 1 reads above its limit and node 4 has a low battery. It
        ' turns Red after UCL_Tripped is set below.
        Assert.Equal("Lime", AlarmColor(web.Html))

        Db.Execute("UPDATE dbo.NodeSettings SET UCL_Tripped = 1 WHERE NodeID = 1")
        web.Get("Default_TALVITRA.aspx")
        Assert.Equal("Red", AlarmColor(web.Html))

        ' Posted with no form values. The export is tab-separated text with the header first.
        web.Post("Export_Button")
        Assert.Contains("TALVITRAReadings.xls", web.Headers("Content-Disposition"))
        Assert.StartsWith("NodeID" & vbTab & "Description" & vbTab & "Timestamp", web.Html)
        Assert.Contains("Freezer 6", web.Html)

        ' A low battery raises the alarm though no limit is tripped.
        Db.Execute("UPDATE dbo.NodeSettings SET UCL_Tripped = 0")
        ' Adds a battery-0 health row for node 1, newer than its reading. With every trip flag
        ' cleared, the alarm still turns Red.
        Db.Execute("INSERT INTO dbo.Node_Status_and_Health (NodeID, Timestamp, BatteryStatus) VALUES (1, @p0, 0)", DateTime.Now)
        web.Get("Default_TALVITRA.aspx")
        Assert.Equal("Red", AlarmColor(web.Html))
    End Sub

    ''' <summary>WFM devices of four channels each (LS, HS, temperature, door), sampled every minute.</summary>
    Private Shared Sub AddFreezers(ParamArray devices() As Integer)
        ' Each device d gets nodes d to d+3 for the LS, HS, temperature and door channels. Device
        ' 100's temperature node is therefore 102 and its door node 103.
        Db.Clear(";WFM")
        For Each device In devices
            Db.AddNode(device, device, "WFM", "Freezer " & device & " LS", 0, 10) : Db.AddNode(device + 1, device, "WFM", "HS", 0, 10)
            Db.AddNode(device + 2, device, "WFM", "Temp", -30, -10) : Db.AddNode(device + 3, device, "WFM", "Door", 0, 5)
        Next
        ' Precision 1 is why values print with one decimal, as -5.0.
        Db.Execute("UPDATE dbo.NodeSettings SET SampleRate = 60, Precision = 1")
    End Sub

    <Fact>
    Public Sub FreezerGridShowsEachDevicesStatusAndExports()
        AddFreezers(100, 200, 300)
        ' Device 100's -5 in Reading5 lies above the temperature channel's -10 limit. Device 200
        ' gets no packet, and device 300's packet is an hour old.
        Packet(100, Recent, 1.5D, 0, 0, -5) : Packet(300, Old, 1.5D, 0, 0, -20)
        Dim web As New WebSession()
        web.Get("Default_Freezer.aspx")
        Assert.Contains("-5.0    -Upper Ctl Limit", Row(web.Html, "100"))
        Assert.Equal("LightGrey", RowColor(web.Html, "200"))
        Assert.Contains("1.5    -Inactive", Row(web.Html, "300"))
        Assert.Equal("Lime", AlarmColor(web.Html))

        ' A normally closed door switch that reads open raises the alarm, whichever device is read after it.
        Db.Execute("UPDATE dbo.NodeSettings SET NodeDetail = 'BINARY-C/O' WHERE NodeID = 103")
        web.Get("Default_Freezer.aspx")
        Assert.Equal("Red", AlarmColor(web.Html))
        ' Clearing NodeDetail again leaves LCL_Tripped on node 300, device 300's LS node, as the
        ' only cause of the final Red.
        Db.Execute("UPDATE dbo.NodeSettings SET NodeDetail = NULL WHERE NodeID = 103")

        Db.Execute("UPDATE dbo.NodeSettings SET LCL_Tripped = 1 WHERE NodeID = 300")
        web.Post("Export_Button")
        Assert.Contains("WFMReadings.xls", web.Headers("Content-Disposition"))
        Assert.Contains("Freezer 300 LS", web.Html)
        Assert.Contains("Upper Ctl Limit", web.Html)
        web.Get("Default_Freezer.aspx")
        Assert.Equal("Red", AlarmColor(web.Html))
    End Sub

    <Fact>
    Public Sub FreezerVerifyStatusOutlastsThePostback()
        AddFreezers(100)
        ' Node 102 is device 100's temperature channel. With EnableVerify set, its in-limit
        ' reading of -20 shows as Verify.
        Db.Execute("UPDATE dbo.NodeSettings SET NodeConfigDetail = 'EnableVerify=True' WHERE NodeID = 102")
        Packet(100, Recent, 1.5D, 0, 0, -20)
        Dim web As New WebSession()
        web.Get("Default_Freezer.aspx")
        Assert.Contains("-20.0    -Verify", Row(web.Html, "100"))
        web.Post("Export_Button")
        ' The Export postback still carries the Verify status into the file.
        Assert.Contains("-20.0    -Verify", web.Html)
    End Sub

    ''' <summary>
    ''' Device 5 has no packet, 70 is recent and Leaking, and 80 is Leaking but an hour old. Node 90
    ''' matches node 70 except for its condition and its Reading3 of 2000, and shows as Out of
    ''' Range.
    ''' </summary>
    Private Shared Sub AddTraps()
        Db.Clear(";WSTM")
        For Each device In {5, 7, 8, 9}
            Db.Execute("INSERT INTO dbo.DeviceInfo (DeviceID, Name, Manufacturer, Size, Location) VALUES (@p0, @p1, 'ACME', '2in', 'Plant')", device, "Trap " & device)
            Db.AddNode(device * 10, device, "WSTM", "Trap " & device)
        Next
        Db.Execute("UPDATE dbo.NodeSettings SET SampleRate = 60")
        Packet(70, Recent, 20, 150, 140, 10, "Leaking") : Packet(80, Old, 20, 150, 140, 10, "Leaking") : Packet(90, Recent, 20, 2000, 140, 10, "OK")
    End Sub

    <Fact>
    Public Sub SteamTrapGridShowsConditionOfflineAndOutOfRangeAndExportsAllColumns()
        AddTraps()
        Dim web As New WebSession()
        web.Get("Default_ST.aspx")
        ' There are nine visible columns, so Condition is index 8. Rows are found by column 1,
        ' DeviceID, because column 0 is the timestamp.
        Assert.Equal({"TimeStamp", "DeviceID", "Name", "Manufacturer", "Size", "InletTemp", "OutletTemp", "Battery", "Condition"}, Headers(web.Html))
        Assert.Equal("No Data", Row(web.Html, "5", 1)(8))
        ' Skip 5 and Take 4 give InletTemp, OutletTemp, Battery and Condition. Indexes 0 and 3
        ' keep InletTemp (Reading3 at one decimal) and Condition.
        Assert.Equal({"150.0", "Leaking"}, Row(web.Html, "7", 1).Skip(5).Take(4).Where(Function(c, i) i = 0 OrElse i = 3).ToArray())
        Assert.Equal("#FFCC33", RowColor(web.Html, "7", 1))
        Assert.Equal("Offline (Leaking)", Row(web.Html, "8", 1)(8))
        ' The out-of-range reading shows both temperatures as a dash.
        Assert.Equal({"-", "-"}, Row(web.Html, "9", 1).Skip(5).Take(2).ToArray())
        Assert.Equal("Out of Range (OK)", Row(web.Html, "9", 1)(8))
        Assert.Equal("Lime", AlarmColor(web.Html))

        Db.Execute("UPDATE dbo.NodeSettings SET UCL_Tripped = 1 WHERE NodeID = 70")
        web.Post("Export_Button")
        Assert.Contains("WSTMReadings.xls", web.Headers("Content-Disposition"))
        ' The export carries columns the grid does not show, ColdJunctionTemp and Location.
        Assert.Contains("ColdJunctionTemp", Headers(web.Html))
        Assert.Contains("Location", Headers(web.Html))
        Assert.Contains("Trap 9", web.Html)
        web.Get("Default_ST.aspx")
        Assert.Equal("Red", AlarmColor(web.Html))
    End Sub

    <Fact>
    Public Sub SteamTrapGridKeepsItsDefaultsWithoutTheSettingsKey()
        AddTraps()
        ' The settings folder is moved aside for the test. The Finally block moves it back even
        ' when an assertion fails, so later tests still find it.
        Dim key = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "App_Data", "Registry", "LocalMachine", "software", "cypress")
        IO.Directory.Move(key, key & ".away")
        Try
            Dim web As New WebSession()
            web.Get("Default_ST.aspx")
            Assert.Equal("Offline (Leaking)", Row(web.Html, "8", 1)(8))
            Assert.Equal("Out of Range (OK)", Row(web.Html, "9", 1)(8))
        Finally
            IO.Directory.Move(key & ".away", key)
        End Try
    End Sub

    <Fact>
    Public Sub SteamTrapColumnCookieHidesTheColumnsItNames()
        AddTraps()
        Dim web As New WebSession()
        ' The cookie marks columns Hide or Show. Size and Manufacturer disappear, and Location,
        ' absent from the default headers, appears. ColdJunctionTemp, which the cookie does not
        ' name, stays shown.
        web.Cookies.Add(New Uri(WebSession.BaseUrl), New Net.Cookie("WSTM_Columns", "Size=Hide&Manufacturer=Hide&Location=Show"))
        web.Get("Default_ST.aspx")
        Dim shown = Headers(web.Html)
        Assert.DoesNotContain("Size", shown)
        Assert.DoesNotContain("Manufacturer", shown)
        Assert.Contains("Location", shown)
        Assert.Contains("ColdJunctionTemp", shown)
        ' A postback keeps the choice.
        web.Post("Button1")
        Assert.DoesNotContain("Size", Headers(web.Html))
        Assert.Contains("Location", Headers(web.Html))
    End Sub

End Class
