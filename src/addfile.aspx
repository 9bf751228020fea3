<%@ Page AutoEventWireup="false" Inherits="MediaPlayer_Media_AddFile" %>
<%@ Register Assembly="AjaxControlToolkit" Namespace="AjaxControlToolkit" TagPrefix="ajaxToolkit" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>Media file</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server">
<Triggers>
  <asp:PostBackTrigger ControlID="btSaveNews" />
  <asp:PostBackTrigger ControlID="btnUpdate" />
</Triggers>
<ContentTemplate>
  Name <asp:TextBox ID="txtMediaName" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator6" runat="server" ControlToValidate="txtMediaName" ErrorMessage="*" /><br />
  Start date <asp:TextBox ID="txtStartDate" runat="server" />
  <asp:Image ID="ImStartDate" runat="server" Width="16" Height="16" BorderWidth="1" />
  <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtStartDate" PopupButtonID="ImStartDate" Format="dd/MM/yyyy" /><br />
  End date <asp:TextBox ID="txtEndDate" runat="server" />
  <asp:Image ID="ImEndDate" runat="server" Width="16" Height="16" BorderWidth="1" />
  <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtEndDate" PopupButtonID="ImEndDate" Format="dd/MM/yyyy" /><br />
  File <asp:FileUpload ID="myFile1" runat="server" /> <span id="StrErrFileUpload" runat="server"></span><br />
  <div id="mediaplayer" runat="server"><span id="MediaFileName" runat="server"></span></div>
  <input type="hidden" id="hdmediafile" runat="server" />
  <span id="msgResult" runat="server"></span><br />
  <asp:Button ID="btSaveNews" runat="server" Text="Save" />
  <asp:Button ID="btnUpdate" runat="server" Text="Update" />
  <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
</ContentTemplate>
</asp:UpdatePanel>
</form>
</body>
</html>
