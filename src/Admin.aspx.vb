' Serves an administration page with three jobs: showing text logs, deleting stored readings by
' time range, and choosing which device types the site runs. On first load it lists the .txt files
' of C:\TALVITRALog and ticks the device checkboxes from the string returned by
' globalObject.GetDeviceList. On every load the same string decides which diagnostic tabs are
' visible. Saving joins the checked types into one string in SiteSettings, then rewrites a default
' page that redirects to the landing page of the first checked type, refreshes the master menu and
' reloads the page. Errors are caught, logged and reported through ErrorDisplay_Label.
Imports System.IO.File
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

Partial Class admin
    Inherits System.Web.UI.Page

    ' ***************************************************************************
    '   Purpose:  This module provides admin functions
    ' ***************************************************************************

#Region "Globals"
    Dim globalObject As CGlobal = New CGlobal
    Dim ModuleName As String = "Admin.aspx"
    ''' <summary>
    ''' Read once per page instance from the application's configuration. Each database method opens
    ''' its own connection with it.
    ''' </summary>
    Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings.Item("TALVITRADataConnectionString").ConnectionString
#End Region

#Region "Constants"
    ''' <summary>
    ''' Target of UpdateDefaultPage, which overwrites this file each time the device types are
    ''' saved.
    ''' </summary>
    Const DEFAULT_PAGE_FILE As String = "c:\\wgrlog\\default.aspx"
#End Region
#Region "Enumerations"
    Public Enum serviceStatus
        Service_stop = 0
        service_start = 1
    End Enum
#End Region

#Region "Page_Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Turns off caching, so each visit is built by the server instead of being served from a
        ' cache.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        If Not User.Identity.IsAuthenticated Then
            ' Redirect with one argument ends the response, so nothing below runs for an anonymous
            ' user. ReturnUrl carries this page's address to the login page.
            Response.Redirect("login.aspx?ReturnUrl=" + Request.Url.ToString)
        End If
        ' The file list and the checkboxes are filled only on the first request, so postbacks keep
        ' the user's choice in the list and the ticks in the boxes.
        If Not IsPostBack Then
            Dim DirName As String = "C:\TALVITRALog"
            Dim diInfo As DirectoryInfo = New DirectoryInfo(DirName & "\")

            'filter out all but txt files 
            Dim diFiles() As System.IO.FileInfo = diInfo.GetFiles("*.txt")
            Dim File As System.IO.FileInfo

            'display Each File in the ListBox 
            ListBox1.Items.Clear()
            For Each File In diFiles
                ' Each entry holds the full path, such as C:\TALVITRALog\run.txt, which
                ' Button7_Click reads back as the file to open.
                ListBox1.Items.Add(DirName & "\" & File.Name)
            Next
            'Load data from SiteSettings
            GetSiteDetail()
        End If

        Dim serviceStr As String = ""
        ' Fetched on every request, postbacks included, so tab visibility follows the currently
        ' stored list.
        serviceStr = globalObject.GetDeviceList

        Dim i As Integer
        ' Starts at 1, so the first tab is never hidden; it is selected below. Matching is a
        ' substring test, so a stored value like ;WFM;WBM shows the WFM and WBM tabs and hides the
        ' WSTM and TALVITRA/WTR ones. Tabs with any other text are left as they are.
        For i = 1 To TabStrip1.Items.Count - 1 Step 1
            Dim sText As String = TabStrip1.Items(i).Text
            If sText = "Diagnostic Data-WSTM" Then
                If serviceStr.Contains("WSTM") = True Then
                    TabStrip1.Items(i).Visible = True
                Else
                    TabStrip1.Items(i).Visible = False
                End If
            ElseIf sText = "Diagnostic Data-TALVITRA/WTR" Then
                If serviceStr.Contains("TALVITRA/WTR") = True Then
                    TabStrip1.Items(i).Visible = True
                Else
                    TabStrip1.Items(i).Visible = False
                End If
            ElseIf sText = "Diagnostic Data-WFM" Then
                If serviceStr.Contains("WFM") = True Then
                    TabStrip1.Items(i).Visible = True
                Else
                    TabStrip1.Items(i).Visible = False
                End If
            ElseIf sText = "Diagnostic Data-WBM" Then
                If serviceStr.Contains("WBM") = True Then
                    TabStrip1.Items(i).Visible = True
                Else
                    TabStrip1.Items(i).Visible = False
                End If
            Else

            End If
        Next

        Dim item As Syncfusion.Web.UI.WebControls.Tools.TabStripItem
        item = TabStrip1.Items(0)
        ' Selecting tab 0 on each load returns the view to the first tab after any postback.
        TabStrip1.SelectedItem = item
    End Sub
#End Region

#Region "Delete_Button_Click"
    Protected Sub Delete_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Delete_Button.Click
        DeleteNodes()
    End Sub
    ''' <summary>
    ''' Deletes rows of Readings and Diagnostic whose Timestamp lies in the entered range, both ends
    ''' included since BETWEEN is inclusive. The text boxes are passed as string parameters and SQL
    ''' Server converts them for the comparison. A text that does not convert raises an error that
    ''' is logged and shown as the generic message.
    ''' </summary>
    Private Sub DeleteNodes()
        Dim strSql As String = ""
        Dim connection As SqlClient.SqlConnection = Nothing
        Try
            connection = New SqlClient.SqlConnection(ConnectionString)
            connection.Open()

            strSql = "DELETE FROM [dbo].[Readings] where [Timestamp] between @StartDT and @EndDT"
            Dim ExecuteCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, connection)
            ExecuteCmd.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
            ExecuteCmd.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
            ' The two deletes are separate commands with no transaction, so if the second one
            ' fails, the rows already removed from Readings stay removed.
            ExecuteCmd.ExecuteScalar()
            ExecuteCmd = Nothing

            strSql = "DELETE FROM [dbo].[Diagnostic] where [Timestamp] between @StartDT and @EndDT"
            Dim ExecuteCmd1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, connection)
            ExecuteCmd1.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
            ExecuteCmd1.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
            ExecuteCmd1.ExecuteScalar()
            ExecuteCmd1 = Nothing

            connection.Close()
        Catch ex As Exception
            If Not connection Is Nothing Then
                connection.Close()
            End If
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Shows the content of the log file chosen in ListBox1 in TextBox1. With nothing chosen it
    ''' does nothing.
    ''' </summary>
    Protected Sub Button7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button7.Click
        If ListBox1.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim FilePath As String
        FilePath = ListBox1.SelectedItem.Text

        ' Only files directly inside C:\TALVITRALog are read. A path in a subfolder or anywhere else is
        ' ignored silently. The folder is taken through GetDirectoryName, as the file's is, so both
        ' are written alike where the runtime maps Windows paths (Mono).
        Dim logDir As String = Path.GetDirectoryName(Path.GetFullPath("C:\TALVITRALog\"))
        Dim fullPath As String = Path.GetFullPath(FilePath)
        If Not String.Equals(Path.GetDirectoryName(fullPath), logDir, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        ' The whole file is loaded into the text box at once.
        Dim reader As StreamReader = New StreamReader(fullPath)
        TextBox1.Text = reader.ReadToEnd()
        reader.Close()
    End Sub

#Region "GetSiteDetail"
    ''' <summary>
    ''' Ticks the device checkboxes whose type appears in the stored list. It only ever sets items
    ''' to selected and is called only from the first-request branch of Page_Load, when nothing has
    ''' been ticked yet. An empty list leaves every box clear.
    ''' </summary>
    Private Sub GetSiteDetail()
        Try
            Dim deviceStr As String = ""
            deviceStr = globalObject.GetDeviceList
            ' The checkbox order must stay TALVITRA/WTR, WFM, WSTM, WBM, WBC, because items are
            ' addressed by index. Matching uses Contains on the stored string.
            If deviceStr <> "" Then
                If deviceStr.Contains("TALVITRA/WTR") = True Then
                    DeviceType_CheckBoxList.Items(0).Selected = True
                End If
                If deviceStr.Contains("WFM") = True Then
                    DeviceType_CheckBoxList.Items(1).Selected = True
                End If
                If deviceStr.Contains("WSTM") = True Then
                    DeviceType_CheckBoxList.Items(2).Selected = True
                End If
                If deviceStr.Contains("WBM") = True Then
                    DeviceType_CheckBoxList.Items(3).Selected = True
                End If
                If deviceStr.Contains("WBC") = True Then
                    DeviceType_CheckBoxList.Items(4).Selected = True
                End If
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        ' Sits after the Try, so this trace is written for both successful and failed loads.
        globalObject.Log("Exit GetSiteDetail()", "TALVITRAWebApp", ModuleName)
    End Sub
#End Region

#Region "Update_Button_Click"
    ''' <summary>
    ''' Saves the checked device types, then makes the rest of the site follow them.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        Dim strSql As String = ""
        Try
            ' This table may only have one record in it
            Dim outStr As String = ""
            Dim i As Integer = 0
            For i = 0 To DeviceType_CheckBoxList.Items.Count - 1 Step 1
                If DeviceType_CheckBoxList.Items(i).Selected() = True Then
                    ' Each checked item adds a semicolon and its text, so ticking WFM and WBM
                    ' gives ;WFM;WBM with a leading separator. The Contains tests in Page_Load and
                    ' GetSiteDetail are not affected by the separators.
                    outStr = outStr & ";" & DeviceType_CheckBoxList.Items(i).Text
                End If
            Next
            ' UpdateDefaultPage runs next and reads these checkboxes, not outStr, so with none
            ' checked item 0 is checked for it to write the TALVITRA landing page.
            If outStr = "" Then
                outStr = "TALVITRA/WTR"
                DeviceType_CheckBoxList.Items(0).Selected = True
            End If
            Using connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
                connection.Open()
                ' The closing bracket ends the table name, so the missing space before Set still
                ' parses. With no WHERE clause, every row of SiteSettings receives the list in its
                ' Modem_PhoneNum column.
                strSql = "Update [dbo].[SiteSettings]" & "Set Modem_PhoneNum=@Modem_PhoneNum"
                Dim ExecuteCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, connection)
                ExecuteCmd.Parameters.AddWithValue("@Modem_PhoneNum", outStr)
                ExecuteCmd.ExecuteScalar()
                connection.Close()
            End Using

            ' Runs only after the database update succeeds. An error above skips the page rewrite,
            ' the menu refresh and the reload.
            UpdateDefaultPage()
            Master.UpdateMenu()
            ' Reloading the page makes Page_Load rebuild the tabs and checkboxes from the newly
            ' stored list. The response is not ended here, so the trace below is written.
            Response.Redirect(Request.Url.ToString, False)
            globalObject.Log("DeviceType =" & outStr & " selected.", "SiteSettings_Trace", "")
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try

        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Overwrites DEFAULT_PAGE_FILE with a small page whose server code redirects to the landing
    ''' page of the chosen device type; CreateText replaces any existing file. For example, with WFM
    ''' and WBM both checked, WFM comes first in list order and the page sends visitors to
    ''' Default_Freezer.aspx.
    ''' </summary>
    Private Sub UpdateDefaultPage()
        Dim outStr As String = ""
        Dim sw As StreamWriter
        Try
            Dim i As Integer = 0
            ' The first checked item in list order wins. WBC and any unknown text fall back to the
            ' TALVITRA page. If nothing is checked, outStr stays empty and an empty file is written.
            For i = 0 To DeviceType_CheckBoxList.Items.Count - 1 Step 1
                If DeviceType_CheckBoxList.Items(i).Selected() = True Then
                    Dim sText As String = DeviceType_CheckBoxList.Items(i).Text
                    If sText = "TALVITRA/WTR" Then
                        ' Quotes are doubled inside the VB string, so the written page contains
                        ' Response.Redirect("Default_TALVITRA.aspx") as ASP.NET inline code.
                        outStr = "<html> <head> <title>TALVITRA Webapp</title> <meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'> <% Response.Redirect(""Default_TALVITRA.aspx"") %> </head> </html>"
                    ElseIf sText = "WFM" Then
                        outStr = "<html> <head> <title>TALVITRA Webapp</title> <meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'> <% Response.Redirect(""Default_Freezer.aspx"") %> </head> </html>"
                    ElseIf sText = "WSTM" Then
                        outStr = "<html> <head> <title>TALVITRA Webapp</title> <meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'> <% Response.Redirect(""Default_ST.aspx"") %> </head> </html>"
                    ElseIf sText = "WBM" Then
                        outStr = "<html> <head> <title>TALVITRA Webapp</title> <meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'> <% Response.Redirect(""Default_UPS.aspx"") %> </head> </html>"
                    Else
                        outStr = "<html> <head> <title>TALVITRA Webapp</title> <meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'> <% Response.Redirect(""Default_TALVITRA.aspx"") %> </head> </html>"
                    End If
                    Exit For
                End If
            Next

            sw = Nothing
            ' Errors here, such as a missing folder or a refused write, are logged and shown as
            ' the generic message. The database change already made by the caller stays in place.
            sw = System.IO.File.CreateText(DEFAULT_PAGE_FILE)
            sw.Write(outStr)
            sw.Close()

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try

    End Sub
#End Region

End Class
