''' <summary>
''' Checks that NodeData1 keeps only rows whose node lies in the typed start-to-end node range and
''' whose timestamp falls in the typed window. Nodes 1 to 2 from 9 AM to 1 PM keep 11.25 and 22.5,
''' printed as 11.2500 and 22.5000, and drop node 3's 33.75 and the next day's 44. Export, posted
''' without the range, yields the same rows.
''' </summary>
Public Class NodeDataTests

    <Fact>
    Public Sub ListsAndExportsTheRowsOfANodeRangeAndTimeRange()
        Db.Clear()
        Db.AddNode(1, 1, "TALVITRA", "A") : Db.AddNode(2, 2, "TALVITRA", "B") : Db.AddNode(3, 3, "TALVITRA", "C")
        Db.AddRows("Readings", "Reading", (1, "3/5/2024 10:00:00", 11.25D), (2, "3/5/2024 12:00:00", 22.5D), (3, "3/5/2024 11:00:00", 33.75D), (1, "3/6/2024 10:00:00", 44D))
        Dim web As New WebSession()
        web.Get("NodeData1.aspx")
        Dim range = New Dictionary(Of String, String) From {
            {"StartDT_TextBox", "3/5/2024 9:00:00 AM"}, {"EndDT_TextBox", "3/5/2024 1:00:00 PM"},
            {"StartNodeID_TextBox", "1"}, {"EndNodeID_TextBox", "2"}}
        web.Post("Button1", range)
        Assert.Contains("<td>11.2500</td>", web.Html)
        Assert.Contains("<td>22.5000</td>", web.Html)
        Assert.DoesNotContain("33.75", web.Html)
        Assert.DoesNotContain("44.0000", web.Html)

        web.Post("Export_Button")
        Assert.Contains("FileName.xls", web.Headers("Content-Disposition"))
        Assert.Contains("11.2500", web.Html)
        Assert.Contains("22.5000", web.Html)
        Assert.DoesNotContain("33.75", web.Html)
    End Sub

End Class
