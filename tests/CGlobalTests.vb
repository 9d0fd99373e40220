Imports System.Threading

''' <summary>The rules of CGlobal that the pages rest on, called as the pages call them.</summary>
Public Class CGlobalTests

    <Fact>
    Public Sub GetNodeListReadsListsAndRangesInOrderAndSkipsWhatIsNotANumber()
        Dim g As New CGlobal()
        ' Order is kept as written (12,3,7 is not sorted), and "1-3" expands inclusively to 1,2,3.
        ' A trailing comma adds nothing. In "x,4,1) OR 1=1" only the piece 4 is a number, so the
        ' result is {4}.
        Assert.Equal({12, 3, 7}, g.GetNodeList("12,3,7").ToArray())
        Assert.Equal({1, 2, 3, 9}, g.GetNodeList("1-3,9").ToArray())
        Assert.Equal({12, 15}, g.GetNodeList("12,15,").ToArray())
        Assert.Equal({4}, g.GetNodeList("x,4,1) OR 1=1").ToArray())
        Assert.Empty(g.GetNodeList(""))
    End Sub

    <Fact>
    Public Sub GetCompressedDataThinsALongSeriesKeepingItsPeaksInTimeOrder()
        Dim g As New CGlobal()
        Dim data As New Dictionary(Of DateTime, Double)
        Dim start As New DateTime(2024, 3, 5)
        ' Keys are added newest first, from 9999 down to 0, so the sorted-keys check proves the
        ' result is put in time order rather than kept in insertion order. The extra 500 at second
        ' 4321 makes the single highest value.
        For i = 9999 To 0 Step -1
            data.Add(start.AddSeconds(i), Math.Sin(i / 50.0) * 100 + If(i = 4321, 500, 0))
        Next
        Dim result = g.GetCompressedData(data, 200)
        ' 10000 points must come out as at least 100 and at most 2000, with the spike kept at its
        ' own timestamp.
        Assert.InRange(result.Count, 100, 2000)
        Assert.Equal(result.Keys.OrderBy(Function(k) k), result.Keys)
        Assert.Equal(data.Values.Max(), result.Values.Max())
        ' Changes under a thousandth of the span (200) may be dropped.
        Assert.InRange(result.Values.Min(), data.Values.Min(), data.Values.Min() + 0.2)
        Assert.Equal(start.AddSeconds(4321), result.First(Function(p) p.Value = result.Values.Max()).Key)

        Dim flat As New Dictionary(Of DateTime, Double)
        For i = 0 To 99
            flat.Add(start.AddMinutes(i), i)
        Next
        ' A 100-point series with 0 as the second argument keeps all 100 points.
        Assert.Equal(100, g.GetCompressedData(flat, 0).Count)
    End Sub

    <Fact>
    Public Sub ValidateDateReadsTheRequestCultureAndRejectsAStartAfterTheEnd()
        ' The thread culture is saved and restored in Finally because SetCulture is expected to
        ' change it, and a changed culture would leak into later date parsing on this thread.
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            Dim g As New CGlobal()
            ' The ";q=0.8" weight is passed as a browser would send it; en-GB makes dates
            ' day-first.
            g.SetCulture("en-GB;q=0.8", "en-GB;q=0.8")
            Dim err As String = ""
            Assert.True(g.ValidateDate("25/12/2024 10:00", "26/12/2024 11:00", err))
            Assert.False(g.ValidateDate("26/12/2024 10:00", "25/12/2024 10:00", err))
            Assert.Equal("The start date must not be after the end date.", err)
            ' Read day-first, "12/25/2024" has month 25, so the start is rejected as invalid
            ' before the order of the two dates is checked.
            Assert.False(g.ValidateDate("12/25/2024 10:00", "26/12/2024 10:00", err))
            Assert.Equal("The start date is not a valid date.", err)
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub GetDataForGraphReadsTheChosenNodesInTheRangeInColumnOrder()
        Db.Clear()
        Db.Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, DeviceType, description, Units, LCL, UCL) VALUES " &
                   "(1, 1, 'UPS', 'UPS', 'Bank 1', 'A', 0, 50), (2, 2, 'UPS', 'UPS', 'Bank 2', 'A', 0, 50)")
        ' The 7 March reading of 44.5 lies outside the 9:00 AM to 1:00 PM window on 5 March, so it
        ' must be missing from the three rows that come back.
        Db.AddRows("WTRReadings", "Reading1", (1, "2024-03-05 10:00", 11.5D), (2, "2024-03-05 11:00", 22.5D), (1, "2024-03-05 12:00", 33.5D), (2, "2024-03-07 10:00", 44.5D))
        ' Nodes are given as "2,1," yet rows come back by time: 11.5 at 10:00 (node 1), 22.5 at
        ' 11:00 (node 2), 33.5 at 12:00 (node 1). The description column is filled from
        ' NodeSettings.
        Dim table = New CGlobal().GetDataForGraph_WBC("2,1,", "3/5/2024 9:00:00 AM", "3/5/2024 1:00:00 PM", "")
        Assert.Equal({"TimeStamp", "Reading", "Description", "NodeID"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({11.5D, 22.5D, 33.5D}, table.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))))
        Assert.Equal(New DateTime(2024, 3, 5, 11, 0, 0), table.Rows(1)(0))
        Assert.Equal("Bank 2", table.Rows(1)(2))
        table.DefaultView.RowFilter = "NodeID=1"
        ' The NodeID column lets a caller split the series: node 1 has the 10:00 and 12:00 rows.
        Assert.Equal(2, table.DefaultView.Count)
    End Sub

End Class
