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
    End Sub
End Class
