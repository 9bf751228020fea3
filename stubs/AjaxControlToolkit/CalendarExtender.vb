' Stand-in for AjaxControlToolkit's CalendarExtender (no registry here serves that package): a click on the
' PopupButtonID control opens the browser's own date picker, and the date picked is written into the
' TargetControlID text box in Format (tokens yyyy, MM and dd).
Imports System.Web.UI

Public Class CalendarExtender
    Inherits Control

    Public Property TargetControlID As String
    Public Property PopupButtonID As String
    Public Property Format As String

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim target As String = NamingContainer.FindControl(TargetControlID).ClientID
        Dim button As String = NamingContainer.FindControl(PopupButtonID).ClientID
        writer.Write("<input type=""date"" id=""{0}"" style=""position:absolute;width:0;height:0;opacity:0"" /><script>" &
            "(function(){{var p=document.getElementById('{0}');" &
            "document.getElementById('{1}').onclick=function(){{p.showPicker()}};" &
            "p.onchange=function(){{var d=p.value.split('-');" &
            "document.getElementById('{2}').value='{3}'.replace('yyyy',d[0]).replace('MM',d[1]).replace('dd',d[2])}}}})();</script>",
            ClientID, button, target, Format)
    End Sub
End Class
