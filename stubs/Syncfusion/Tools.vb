' Stand-in for Syncfusion's tab strip: the tabs (TabStripItem children) switch, in the browser, which
' page view of the linked MultiPage is shown; a hidden tab is not rendered.
Imports System.Web.UI.WebControls

Namespace Syncfusion.Web.UI.WebControls.Tools

    Public Class TabStripItem
        Inherits Control
        Public Property Text As String
    End Class

    <ParseChildren(False)>
    Public Class TabStrip
        Inherits WebControl

        Public Property MultiPageID As String
        Private selectedIndex As Integer

        Public ReadOnly Property Items As List(Of TabStripItem)
            Get
                Return Controls.OfType(Of TabStripItem).ToList()
            End Get
        End Property

        Public Property SelectedItem As TabStripItem
            Get
                Return Items(selectedIndex)
            End Get
            Set(value As TabStripItem)
                selectedIndex = Items.IndexOf(value)
            End Set
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Dim pages = TryCast(NamingContainer.FindControl(MultiPageID), MultiPage)
            If pages IsNot Nothing Then pages.SelectedIndex = selectedIndex
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim pages = TryCast(NamingContainer.FindControl(MultiPageID), MultiPage)
            writer.Write("<div id=""" & ClientID & """ class=""tabstrip"">")
            Dim items = Me.Items
            For i = 0 To items.Count - 1
                If Not items(i).Visible Then Continue For
                Dim script = If(pages Is Nothing, "", "var v=document.getElementById('" & pages.ClientID & "').children;for(var k=0;k<v.length;k++)v[k].style.display=k==" & i & "?'':'none';return false;")
                writer.Write("<a href=""#"" class=""tab"" onclick=""" & HttpUtility.HtmlAttributeEncode(script) & """>" & HttpUtility.HtmlEncode(items(i).Text) & "</a> ")
            Next
            writer.Write("</div>")
        End Sub
    End Class

    ''' <summary>Holds the page views; only the selected one is shown at first.</summary>
    <ParseChildren(False)>
    Public Class MultiPage
        Inherits WebControl
        Public Property SelectedIndex As Integer

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """>")
            Dim views = Controls.OfType(Of PageView).ToList()
            For i = 0 To views.Count - 1
                writer.Write("<div style=""" & If(i = SelectedIndex, "", "display:none") & """>")
                views(i).RenderControl(writer)
                writer.Write("</div>")
            Next
            writer.Write("</div>")
        End Sub
    End Class

    Public Class PageView
        Inherits Panel
    End Class

End Namespace
