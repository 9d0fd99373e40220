Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>The site's database, reached with SqlClient through the connection string of src/web.config,
''' as the collector that fills it would.</summary>
Public Module Db
    Public ReadOnly ConnectionString As String = Regex.Match(
        IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "web.config")),
        "connectionString=""([^""]*)""").Groups(1).Value

    ''' <summary>Runs SQL with @p0, @p1 … taken from values.</summary>
    Public Function Execute(ByVal sql As String, ParamArray values() As Object) As Integer
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Query(ByVal sql As String) As DataTable
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, conn)
            conn.Open()
            Dim table As New DataTable()
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>Empties every table the collector fills; SiteSettings keeps its one row, holding the
    ''' given device list.</summary>
    Public Sub Clear(Optional ByVal deviceList As String = "TALVITRA/WTR")
        For Each table In {"NodeSettings", "DeviceInfo", "Readings", "Node_Status_and_Health", "Diagnostic", "WTRReadings"}
            Execute("DELETE FROM dbo." & table)
        Next
        Execute("UPDATE dbo.SiteSettings SET Modem_PhoneNum = @p0", deviceList)
    End Sub

    ''' <summary>Rows of (NodeID, invariant timestamp text, value) into a table's NodeID, Timestamp and the given column.</summary>
    Public Sub AddRows(ByVal table As String, ByVal column As String, ParamArray rows() As (Integer, String, Decimal))
        For Each r In rows
            Execute("INSERT INTO dbo." & table & " (NodeID, Timestamp, " & column & ") VALUES (@p0, @p1, @p2)", r.Item1, DateTime.Parse(r.Item2, Globalization.CultureInfo.InvariantCulture), r.Item3)
        Next
    End Sub

    Public Sub AddNode(ByVal nodeId As Integer, ByVal deviceId As Integer, ByVal deviceDetail As String, ByVal description As String,
                       Optional ByVal lcl As Decimal = 0, Optional ByVal ucl As Decimal = 100)
        Execute("INSERT INTO dbo.NodeSettings (NodeID, DeviceID, DeviceDetail, description, LCL, UCL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                nodeId, deviceId, deviceDetail, description, lcl, ucl)
    End Sub
End Module
