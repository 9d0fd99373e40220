' Stand-in for AjaxControlToolkit's FilteredTextBoxExtender: a script that lets only the chosen
' characters be typed into the target text box.
Imports System.Web.UI.WebControls

Namespace AjaxControlToolkit

    <Flags>
    Public Enum FilterTypes
        Custom = 1
        Numbers = 2
        UppercaseLetters = 4
        LowercaseLetters = 8
    End Enum

    Public Class FilteredTextBoxExtender
        Inherits WebControl

        Public Property TargetControlID As String
        Public Property FilterType As FilterTypes = FilterTypes.Custom
        Public Property ValidChars As String = ""

        ''' <summary>
        ''' This stub only ever lists characters to allow; it has no FilterMode, unlike
        ''' AjaxControlToolkit's extender, whose InvalidChars mode lists characters to reject
        ''' instead.
        ''' </summary>
        Private Function AllowedCharacters() As String
            Dim allowed = If(FilterType.HasFlag(FilterTypes.Custom), ValidChars, "")
            If FilterType.HasFlag(FilterTypes.Numbers) Then allowed &= "0123456789"
            If FilterType.HasFlag(FilterTypes.UppercaseLetters) Then allowed &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            If FilterType.HasFlag(FilterTypes.LowercaseLetters) Then allowed &= "abcdefghijklmnopqrstuvwxyz"
            Return allowed
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim target = NamingContainer.FindControl(TargetControlID)
            If target Is Nothing Then Return
            writer.Write("<script type=""text/javascript"">(function(){var t=document.getElementById('" & target.ClientID &
                         "');if(t)t.onkeypress=function(e){e=e||window.event;var c=e.charCode||e.keyCode;return c<32||" &
                         HttpUtility.JavaScriptStringEncode(AllowedCharacters(), True) & ".indexOf(String.fromCharCode(c))>=0;};})();</script>")
        End Sub
    End Class

End Namespace
