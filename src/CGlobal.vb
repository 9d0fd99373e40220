Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Helpers every page shares: the log file, the device list and the database reads. Each request
''' creates its own instance, so the constructor does no work; only the log file is shared.
''' </summary>
Public Class CGlobal

    Const LOG_FOLDER As String = "C:\TALVITRALog"
    ''' <summary>Points a compressed series keeps at most.</summary>
    Const COMPRESSED_POINTS As Integer = 2000
    Private Shared ReadOnly LogLock As New Object

    ''' <summary>What a node's row in NodeSettings says; the pages fill it field by field too.</summary>
    Public Structure NodeInfo
        Public NodeID As Integer
        Public Precision As Integer
        Public NodeDetail As String
        Public NodeConfigDetail As String
        Public MaxValue As Double
        Public MinValue As Double
        Public LCL As Double
        Public UCL As Double
        Public Units As String
        Public Description As String
    End Structure

    ''' <summary>The text the pages show in place of an exception's.</summary>
    Public ReadOnly Property Error_Message() As String = "An error occurred while processing the request. Please try again or contact the administrator."

    ' NodeSettings, read once per instance (one request) by LoadNodes.
    Private nodes As List(Of NodeInfo)
    Private ReadOnly deviceDetails As New Dictionary(Of Integer, String)
    Private ReadOnly sampleRates As New Dictionary(Of Integer, Integer)

    Private ReadOnly Property ConnectionString() As String
        Get
            Return ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Appends one line to the text file of the category (e.g. TALVITRAWebApp.txt) in the log
    ''' folder that Admin lists. Never throws: it is called from Catch blocks.
    ''' </summary>
    Public Sub Log(ByVal message As String, ByVal category As String, ByVal moduleName As String)
        Try
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & moduleName & vbTab & message & vbCrLf
            SyncLock LogLock
                Try
                    File.AppendAllText(LOG_FOLDER & "\" & category & ".txt", line)
                Catch ex As DirectoryNotFoundException
                    Directory.CreateDirectory(LOG_FOLDER)
                    File.AppendAllText(LOG_FOLDER & "\" & category & ".txt", line)
                End Try
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The device types Admin stored in SiteSettings.Modem_PhoneNum (";WFM;WBM", or "TALVITRA/WTR"
    ''' when none was checked); "" when there is none or the read fails.
    ''' </summary>
    Public Function GetDeviceList() As String
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand("SELECT TOP 1 Modem_PhoneNum FROM [dbo].[SiteSettings]", conn)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse value Is DBNull.Value Then Return ""
                Return CStr(value)
            End Using
        Catch ex As Exception
            Log("GetDeviceList() Error;" & ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            Return ""
        End Try
    End Function

    ''' <summary>Writes to the Windows event log; failures (no right to create the source) are ignored.</summary>
    Public Sub WriteToEventLog(ByVal message As String, ByVal type As EventLogEntryType)
        Try
            EventLog.WriteEntry("TALVITRAWebApp", message, type)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The node ids of a text such as "3,7,12" or "1-255" (an inclusive range), in input order.
    ''' Blank and non-numeric parts are skipped, so the result can go into SQL as it is.
    ''' </summary>
    Public Function GetNodeList(ByVal text As String) As List(Of Integer)
        Dim list As New List(Of Integer)
        If text Is Nothing Then Return list
        For Each part As String In text.Split(","c)
            Dim bounds() As String = part.Split("-"c)
            Dim first, last As Integer
            If bounds.Length = 1 AndAlso Integer.TryParse(part.Trim(), first) Then
                list.Add(first)
            ElseIf bounds.Length = 2 AndAlso Integer.TryParse(bounds(0).Trim(), first) AndAlso Integer.TryParse(bounds(1).Trim(), last) Then
                For id As Integer = first To last
                    list.Add(id)
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>Sets the request's culture from the browser's language ("de", "en-GB;q=0.8");
    ''' an unknown one leaves the culture as it is.</summary>
    Public Sub SetCulture(ByVal culture As String, ByVal uiCulture As String)
        Try
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(culture.Split(";"c)(0).Trim())
            Thread.CurrentThread.CurrentUICulture = CultureInfo.CreateSpecificCulture(uiCulture.Split(";"c)(0).Trim())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The first language of the request's Accept-Language header without its quality
    ''' ("en-GB;q=0.8" gives "en-GB"); "" when the browser sends none.</summary>
    Public Function FirstUserLanguage(ByVal request As HttpRequest) As String
        If request.UserLanguages Is Nothing OrElse request.UserLanguages.Length = 0 Then Return ""
        Return request.UserLanguages(0).Split(";"c)(0).Trim()
    End Function

    ''' <summary>Keeps browsers and proxies from reusing a stored copy of the page.</summary>
    Public Sub SetPageCache(ByVal page As System.Web.UI.Page)
        page.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        page.Response.Cache.SetNoStore()
        page.Response.Cache.SetExpires(DateTime.Now.AddDays(-1))
    End Sub

    ''' <summary>Runs a SELECT as it is given and returns all its rows. dataType, from the pages'
    ''' ?DataType=, selects nothing here.</summary>
    Public Function GetDBSelectResult(ByVal sql As String, ByVal dataType As String) As DataTable
        Return Query(sql, Nothing)
    End Function

    Private Function Query(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object)) As DataTable
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, conn)
            If parameters IsNot Nothing Then
                For Each pair In parameters
                    cmd.Parameters.AddWithValue(pair.Key, pair.Value)
                Next
            End If
            conn.Open()
            Dim table As New DataTable()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Using
    End Function

    Private Sub LoadNodes()
        If nodes IsNot Nothing Then Exit Sub
        Dim table As DataTable = Query("SELECT NodeID, Precision, NodeDetail, NodeConfigDetail, MaxValue, MinValue, LCL, UCL, Units, description, DeviceDetail, SampleRate FROM dbo.NodeSettings ORDER BY NodeID", Nothing)
        nodes = New List(Of NodeInfo)
        For Each row As DataRow In table.Rows
            Dim node As NodeInfo
            node.NodeID = CInt(row("NodeID"))
            node.Precision = If(IsDBNull(row("Precision")), -1, CInt(row("Precision")))
            node.NodeDetail = If(IsDBNull(row("NodeDetail")), "", CStr(row("NodeDetail")))
            node.NodeConfigDetail = If(IsDBNull(row("NodeConfigDetail")), "", CStr(row("NodeConfigDetail")))
            node.MaxValue = If(IsDBNull(row("MaxValue")), 0, CDbl(row("MaxValue")))
            node.MinValue = If(IsDBNull(row("MinValue")), 0, CDbl(row("MinValue")))
            node.LCL = If(IsDBNull(row("LCL")), 0, CDbl(row("LCL")))
            node.UCL = If(IsDBNull(row("UCL")), 0, CDbl(row("UCL")))
            node.Units = If(IsDBNull(row("Units")), "", CStr(row("Units")))
            node.Description = If(IsDBNull(row("description")), Nothing, CStr(row("description")))
            nodes.Add(node)
            deviceDetails(node.NodeID) = If(IsDBNull(row("DeviceDetail")), "", CStr(row("DeviceDetail")))
            sampleRates(node.NodeID) = If(IsDBNull(row("SampleRate")), 0, CInt(row("SampleRate")))
        Next
    End Sub

    ''' <summary>Every node, or those of one device type (DeviceDetail, e.g. "UPS"); empty, never
    ''' Nothing, when the read fails.</summary>
    Public Function GetNodeInfoListFromDB(Optional ByVal deviceType As String = "", Optional ByVal dataType As String = "") As NodeInfo()
        Try
            LoadNodes()
            Return nodes.Where(Function(n) deviceType = "" OrElse deviceDetails(n.NodeID) = deviceType).ToArray()
        Catch ex As Exception
            Log("GetNodeInfoListFromDB() Error;" & ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            Return New NodeInfo() {}
        End Try
    End Function

    Public Function GetNodeIDListFromDB() As List(Of Integer)
        Return GetNodeInfoListFromDB().Select(Function(n) n.NodeID).ToList()
    End Function

    ''' <summary>The node's sample interval in seconds; 0 when unknown.</summary>
    Public Sub GetNodeSampleRate(ByVal nodeId As Integer, ByRef interval As Integer)
        GetNodeInfoListFromDB()
        If Not sampleRates.TryGetValue(nodeId, interval) Then interval = 0
    End Sub

    ''' <summary>The node's span, MaxValue - MinValue; 0 for an unknown node.</summary>
    Public Function GetNodeIDDelta(ByVal nodeId As Integer) As Integer
        For Each node In GetNodeInfoListFromDB()
            If node.NodeID = nodeId Then Return CInt(node.MaxValue - node.MinValue)
        Next
        Return 0
    End Function

    Public Function GetNodeIDUnits(ByVal nodeId As Integer) As String
        For Each node In GetNodeInfoListFromDB()
            If node.NodeID = nodeId Then Return node.Units
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Thins a long series for display: changes smaller than a thousandth of the node's span (delta)
    ''' are dropped, then each of COMPRESSED_POINTS / 2 equal slices keeps its lowest and highest
    ''' point, so peaks stay. Keys come back ascending.
    ''' </summary>
    Public Function GetCompressedData(ByVal data As Dictionary(Of DateTime, Double), ByVal delta As Integer) As Dictionary(Of DateTime, Double)
        Dim points = data.OrderBy(Function(p) p.Key).ToList()
        If delta > 0 AndAlso points.Count > 2 Then
            Dim kept As New List(Of KeyValuePair(Of DateTime, Double)) From {points(0)}
            For i As Integer = 1 To points.Count - 2
                If Math.Abs(points(i).Value - kept(kept.Count - 1).Value) >= delta / 1000.0 Then kept.Add(points(i))
            Next
            kept.Add(points(points.Count - 1))
            points = kept
        End If
        Dim result As New Dictionary(Of DateTime, Double)
        If points.Count <= COMPRESSED_POINTS Then
            For Each p In points
                result.Add(p.Key, p.Value)
            Next
            Return result
        End If
        Dim slices As Integer = COMPRESSED_POINTS \ 2
        For slice As Integer = 0 To slices - 1
            Dim first As Integer = CInt(CLng(points.Count) * slice \ slices)
            Dim last As Integer = CInt(CLng(points.Count) * (slice + 1) \ slices) - 1
            Dim low As Integer = first, high As Integer = first
            For i As Integer = first To last
                If points(i).Value < points(low).Value Then low = i
                If points(i).Value > points(high).Value Then high = i
            Next
            result.Add(points(Math.Min(low, high)).Key, points(Math.Min(low, high)).Value)
            If low <> high Then result.Add(points(Math.Max(low, high)).Key, points(Math.Max(low, high)).Value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The ids of the UPS battery nodes (Units mV) whose descriptions are in descs, a list of quoted
    ''' descriptions ('UPS1_Bank1_Bat1','UPS1_Bank1_Bat2') or "ALL", as ",12,13"; Nothing when none.
    ''' map gets each id's description.
    ''' </summary>
    Public Function GetNodeIDListFromDescription(ByVal descs As String, ByRef map As Dictionary(Of Int32, String), ByVal dataType As String) As String
        Dim wanted As New List(Of String)
        For Each m As Match In Regex.Matches(descs, "'((?:[^']|'')*)'")
            wanted.Add(m.Groups(1).Value.Replace("''", "'"))
        Next
        map = New Dictionary(Of Int32, String)
        Dim result As New StringBuilder
        For Each node In GetNodeInfoListFromDB("UPS")
            If node.Units = "mV" AndAlso (descs = "ALL" OrElse wanted.Contains(node.Description)) Then
                map(node.NodeID) = node.Description
                result.Append(",").Append(node.NodeID)
            End If
        Next
        Return If(result.Length = 0, Nothing, result.ToString())
    End Function

    ''' <summary>Both dates must read in the request's culture and the start must not be after the
    ''' end; err says which is wrong.</summary>
    Public Function ValidateDate(ByVal startDate As String, ByVal endDate As String, ByRef err As String) As Boolean
        Dim startValue, endValue As DateTime
        If Not DateTime.TryParse(startDate, CultureInfo.CurrentCulture, DateTimeStyles.None, startValue) Then
            err = "The start date is not a valid date."
            Return False
        End If
        If Not DateTime.TryParse(endDate, CultureInfo.CurrentCulture, DateTimeStyles.None, endValue) Then
            err = "The end date is not a valid date."
            Return False
        End If
        If startValue > endValue Then
            err = "The start date must not be after the end date."
            Return False
        End If
        err = ""
        Return True
    End Function

    ''' <summary>A date as the pages hand it over: en-US text with the time ("3/5/2024 2:00:00 PM"), or
    ''' text in the request's culture (the exports' dates).</summary>
    Private Shared Function ParseDate(ByVal text As String) As DateTime
        Dim value As DateTime
        If DateTime.TryParseExact(text, "M/d/yyyy h:mm:ss tt", CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, value) Then Return value
        Return DateTime.Parse(text, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Runs a graph query whose "{0}" is replaced by the parameters of the ids (parsed with
    ''' GetNodeList, so raw text box text is fine) and whose @Start and @End are the dates.
    ''' </summary>
    Private Function GraphData(ByVal sql As String, ByVal ids As String, ByVal startDate As String, ByVal endDate As String) As DataTable
        Dim parameters As New Dictionary(Of String, Object)
        parameters("@Start") = ParseDate(startDate)
        parameters("@End") = ParseDate(endDate)
        Dim names As New List(Of String)
        For Each id In GetNodeList(ids).Distinct()
            names.Add("@id" & names.Count)
            parameters(names(names.Count - 1)) = id
        Next
        If names.Count = 0 Then names.Add("NULL")
        Return Query(String.Format(sql, String.Join(",", names)), parameters)
    End Function

    ''' <summary>WBM packets: 0 time, 1 sequence, 2 RSSI, 3 name, and NodeID.</summary>
    Public Function GetDataForGraph_WBM_BTRS(ByVal ids As String, ByVal startDate As String, ByVal endDate As String) As DataTable
        Return GraphData("SELECT d.Timestamp, d.Sequence, d.RSSI0, ns.description, d.NodeID FROM dbo.Diagnostic d JOIN dbo.NodeSettings ns ON ns.NodeID = d.NodeID " &
                         "WHERE d.NodeID IN ({0}) AND d.Timestamp BETWEEN @Start AND @End ORDER BY d.Timestamp", ids, startDate, endDate)
    End Function

    ''' <summary>UPS battery packets: 0 time, 1-3 Reading1-3 (mV, C, mOhm), 4 name, 5 NodeID (the
    ''' packet graph's value).</summary>
    Public Function GetDataForGraph_WBM(ByVal ids As String, ByVal startDate As String, ByVal endDate As String, ByVal dataType As String) As DataTable
        Return GraphData("SELECT Timestamp, Reading1, Reading2, Reading3, description, NodeID FROM dbo.WTRUPSReadings_EngValue " &
                         "WHERE NodeID IN ({0}) AND Timestamp BETWEEN @Start AND @End ORDER BY Timestamp", ids, startDate, endDate)
    End Function

    ''' <summary>WFM packets: 0 time, 1-4 low/high-stage current, door switch, temperature, 5 name,
    ''' 6 NodeID (the packet graph's value).</summary>
    Public Function GetDataForGraph_WFM(ByVal ids As String, ByVal startDate As String, ByVal endDate As String, ByVal dataType As String) As DataTable
        Return GraphData("SELECT r.Timestamp, r.Reading1, r.Reading2, r.Reading4, r.Reading5, ns.description, r.NodeID FROM dbo.WTRReadings_EngValue r " &
                         "JOIN dbo.NodeSettings ns ON ns.NodeID = r.NodeID WHERE r.NodeID IN ({0}) AND r.Timestamp BETWEEN @Start AND @End ORDER BY r.Timestamp", ids, startDate, endDate)
    End Function

    ''' <summary>WSTM packets by device: 0 time, 1-3 inlet, outlet, delta temperature, 4 name, 5 DeviceID
    ''' (the packet graph's value).</summary>
    Public Function GetDataForGraph_WSTM(ByVal ids As String, ByVal startDate As String, ByVal endDate As String, ByVal dataType As String) As DataTable
        Return GraphData("SELECT TimeStamp, InletTemp, OutletTemp, DeltaTemp, Name, DeviceID FROM dbo.WSTMReadings_EngValue " &
                         "WHERE DeviceID IN ({0}) AND TimeStamp BETWEEN @Start AND @End ORDER BY TimeStamp", ids, startDate, endDate)
    End Function

    ''' <summary>UPS bank current: 0 time, 1 reading, 2 name, and NodeID.</summary>
    Public Function GetDataForGraph_WBC(ByVal ids As String, ByVal startDate As String, ByVal endDate As String, ByVal dataType As String) As DataTable
        Return GraphData("SELECT TimeStamp, Reading, Description, NodeID FROM dbo.WTRUPSCurrent_Readings_EngValue " &
                         "WHERE NodeID IN ({0}) AND TimeStamp BETWEEN @Start AND @End ORDER BY TimeStamp", ids, startDate, endDate)
    End Function

End Class
