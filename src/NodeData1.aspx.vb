' Shows node data from SqlDataSource1 in GridView1, filtered by a start and end time and a start
' and end node ID. On the first request, Page_Load fills the filter boxes with defaults and copies
' them into the data source's select parameters. Button1 rebinds the grid, and Export_Button sends
' the grid's rendered HTML table as a downloadable .xls file.
Imports System.IO
Imports System.Web.UI


Public Class NodeData1
    Inherits System.Web.UI.Page

    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EndNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EndDT_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents StartNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents StartDT_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' The default window is the last two hours. Each DateTime is implicitly converted to
            ' text in the current culture's format.
            StartDT_TextBox.Text = System.DateTime.Now.AddHours(-2)
            EndDT_TextBox.Text = System.DateTime.Now
            StartNodeID_TextBox.Text = 1
            EndNodeID_TextBox.Text = 1

            ' These defaults are set only when the page is not a postback, so later requests keep
            ' whatever values the parameters then resolve to.
            SqlDataSource1.SelectParameters("StartDT").DefaultValue = StartDT_TextBox.Text
            SqlDataSource1.SelectParameters("EndDT").DefaultValue = EndDT_TextBox.Text
            SqlDataSource1.SelectParameters("StartNodeID").DefaultValue = StartNodeID_TextBox.Text
            SqlDataSource1.SelectParameters("EndNodeID").DefaultValue = EndNodeID_TextBox.Text

        End If

    End Sub

    Protected Sub Export_Button_Click(sender As Object, e As EventArgs) Handles Export_Button.Click
        ' Paging is turned off before rebinding so that every matching row is exported, not just
        ' the current page.
        GridView1.AllowPaging = False
        GridView1.DataBind()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment;filename=FileName.xls")
        Response.Charset = ""
        Response.ContentType = "application/vnd.xls"
        ' The grid's HTML is rendered into memory and written as the response body.
        Dim stringWrite As New System.IO.StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)
        GridView1.RenderControl(htmlWrite)
        Response.Write(stringWrite.ToString())
        Response.[End]()
        GridView1.AllowPaging = True
    End Sub


    ''' <summary>
    ''' Left empty so that GridView1.RenderControl can run outside the page's form without ASP.NET
    ''' throwing an exception.
    ''' </summary>
    Public Overloads Overrides Sub VerifyRenderingInServerForm(control As Control)
        ' Verifies that the control be rendered
    End Sub


    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        GridView1.DataBind()
    End Sub
End Class
