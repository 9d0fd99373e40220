''' <summary>
''' Tests AlarmReset_ST.aspx against nodes set up by AddTrippedNodes: three WSTM nodes under devices
''' 5 and 6 and one TALVITRA node, with every tripped flag set to 1. Flags packs a node's LCL, UCL
''' and BATT flags into a string such as "111", so each test can see exactly which flags of which
''' nodes a reset cleared.
''' </summary>
Public Class AlarmResetTests

    Private Shared Function Flags(ByVal nodeId As Integer) As String
        Dim row = Db.Query("SELECT LCL_Tripped, UCL_Tripped, BATT_Tripped FROM dbo.NodeSettings WHERE NodeID = " & nodeId).Rows(0)
        Return String.Format("{0}{1}{2}", row(0), row(1), row(2))
    End Function

    Private Shared Sub AddTrippedNodes()
        Db.Clear(";WSTM")
        Db.Execute("INSERT INTO dbo.DeviceInfo (DeviceID, Name) VALUES (5, 'Trap Five'), (6, 'Trap Six')")
        Db.AddNode(10, 5, "WSTM", "Trap 5 inlet") : Db.AddNode(11, 5, "WSTM", "Trap 5 outlet")
        Db.AddNode(12, 6, "WSTM", "Trap 6 inlet") : Db.AddNode(20, 20, "TALVITRA", "Freezer")
        Db.Execute("UPDATE dbo.NodeSettings SET LCL_Tripped = 1, UCL_Tripped = 1, BATT_Tripped = 1")
    End Sub

    <Fact>
    Public Sub ListsOneRowPerDeviceAndItsRowButtonResetsThatNodeOnly()
        AddTrippedNodes()
        Dim web As New WebSession()
        web.Get("AlarmReset_ST.aspx")
        Assert.Contains("href=""AlarmReset_ST.aspx""", web.Html)
        ' Three WSTM nodes but only two Reset buttons: one row per device, showing node 10 for
        ' device 5 and node 12 for device 6.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(web.Html, "value=""Reset""").Count)
        Assert.Contains("<td>Trap Five</td><td>10</td>", web.Html)
        Assert.Contains("<td>Trap Six</td><td>12</td>", web.Html)

        ' Fires the Reset command of GridView row 0 (device 5, node 10). Node 11 belongs to the
        ' same device yet keeps "111".
        web.Post(Nothing, Nothing, "GridView1", "Reset$0")
        Assert.Equal("000", Flags(10))
        Assert.Equal("111", Flags(11))
        Assert.Equal("111", Flags(12))
    End Sub

    <Fact>
    Public Sub ResetAllClearsTheLimitFlagsOfEveryWstmNode()
        AddTrippedNodes()
        Dim web As New WebSession()
        web.Get("AlarmReset_ST.aspx")
        ' Button1 clears only the first two digits (LCL and UCL) of every WSTM node, leaving BATT
        ' at 1. Node 20 is TALVITRA, so it stays "111".
        web.Post("Button1")
        Assert.Contains("<td>Trap Five</td><td>10</td><td>0</td>", web.Html)
        Assert.Equal("001", Flags(10))
        Assert.Equal("001", Flags(11))
        Assert.Equal("001", Flags(12))
        Assert.Equal("111", Flags(20))
    End Sub

End Class
