''' <summary>
''' Works round Mono's Menu, which web.config's tagMapping puts in place of every asp:Menu (the
''' pages' Menu1 of day counts). Mono keeps the clicked item selected into the next request, and
''' un-selecting that item there (StartDT_TextBox_TextChanged) makes Mono's Menu dereference a null
''' item. This menu does not carry the clicked item over; within the request of the click it is
''' selected as before.
''' </summary>
Public Class DayCountMenu
    Inherits Menu

    Protected Overrides Sub LoadControlState(ByVal savedState As Object)
    End Sub
End Class
