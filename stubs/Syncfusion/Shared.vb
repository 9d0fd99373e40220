' Stand-in for Syncfusion's shared web controls: the calendar text box family (a text input whose
' Value is a date shown in the request's culture) and the waiting popup (shows nothing).
Imports System.Web.UI.WebControls

Namespace Syncfusion.Web.UI.WebControls.[Shared]

    Public Class BaseEditTextBox
        Inherits TextBox
    End Class

    Public Class DateTimeTextBox
        Inherits BaseEditTextBox

        ''' <summary>The date of the text; setting it shows the date alone, in the current culture.</summary>
        Public Property Value As DateTime
            Get
                Return DateTime.Parse(Text)
            End Get
            Set(value As DateTime)
                Text = value.ToShortDateString()
            End Set
        End Property
    End Class

    Public Class DropDownCalendarControl
        Inherits DateTimeTextBox
    End Class

    Public Class WaitingPopup
        Inherits WebControl
        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

End Namespace
