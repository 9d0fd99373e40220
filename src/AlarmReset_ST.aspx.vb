' Shows a grid with one row per WSTM device and lets users clear its tripped alarm flags in
' NodeSettings. Update fills the grid from the database. Page_Load calls it on every request,
' including postbacks, before any click handler runs. The button clears the limit flags for all
' WSTM nodes, and a grid row command clears the flags for one node. Both reset paths rebind the
' grid afterward so it shows the new flag values, and they log any database error instead of
' throwing it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Class AlarmReset_ST
    Inherits System.Web.UI.Page

    Private globalObject As New CGlobal
    Dim ModuleName As String = "AlarmReset_ST.aspx"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        Update()
    End Sub



    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""

        ' Only the LCL and UCL flags are cleared here; the per-node reset also clears
        ' BATT_Tripped.
        sqlQuery = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0 where DeviceDetail='WSTM'"

        Try

            Using conn As New SqlConnection(constr)
                conn.Open()
                Dim cmd As New SqlCommand(sqlQuery, conn)
                ' The UPDATE runs through ExecuteScalar and its result is discarded, so the number
                ' of changed rows is never checked.
                cmd.ExecuteScalar()
                cmd = Nothing
                conn.Close()
            End Using
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        ' The grid was already bound in Page_Load with the old flags, so it is bound again here.
        Update()


    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        ' The command argument is read as a row index, and Integer.Parse throws if it is not
        ' numeric.
        Dim rowIndex As Integer = Integer.Parse(CStr(e.CommandArgument))
        Dim NodeId As String = CStr(Me.GridView1.DataKeys(rowIndex).Value)

        ResetAlarmForNodeID(NodeId)

    End Sub

    Private Sub ResetAlarmForNodeID(ByVal NodeID As String)

        Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""

        sqlQuery = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0, [BATT_Tripped]=0 where NodeID=@NodeID"

        Try
            Using conn As New SqlConnection(constr)
                conn.Open()
                Dim cmd As New SqlCommand(sqlQuery, conn)
                ' A Nothing id is sent as an empty string rather than DBNull.
                cmd.Parameters.AddWithValue("@NodeID", If(NodeID, ""))
                cmd.ExecuteScalar()
                cmd = Nothing
                conn.Close()
            End Using
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Update()

    End Sub

    Private Sub Update()
        Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Try
            Dim sqlQuery As String = ""
            ' The subquery keeps the smallest NodeID for each WSTM device, so a device with nodes
            ' 7 and 3 shows only node 3's settings.
            sqlQuery = "select di.deviceid, di.name, NS.nodeid,NS.UCL_Tripped, NS.SMSAlarm,NS.Excursion_Limit from ( SELECT MIN(NodeID) as NodeID, DeviceID as DeviceID From  NodeSettings  where DeviceDetail='WSTM' Group By DeviceID ) as tempNS  JOIN Nodesettings NS on tempNS.NodeID = NS.NodeID  JOIN DeviceInfo di on NS.DeviceID=di.DeviceID"

            Using conn As New SqlConnection(constr)
                conn.Open()
                Dim cmd As New SqlCommand(sqlQuery, conn)

                Dim dr As SqlDataReader = cmd.ExecuteReader()
                Dim dt As New DataTable
                dt.Load(dr)
                dr.Close()

                GridView1.DataSource = dt
                GridView1.DataBind()
                conn.Close()

            End Using
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

End Class
