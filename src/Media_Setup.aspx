<%@ Page AutoEventWireup="false" Inherits="MediaPlayer_Media_Setup" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>Media files</title></head>
<body>
<form id="form1" runat="server">
<a href="addfile.aspx">Add media file</a>
<asp:GridView ID="gvMedia" runat="server" AutoGenerateColumns="false">
<Columns>
  <asp:HyperLinkField HeaderText="Name" DataTextField="filename" DataNavigateUrlFields="mediaid" DataNavigateUrlFormatString="addfile.aspx?Action=1&amp;mediaID={0}" />
  <asp:BoundField HeaderText="File" DataField="mediafilename" />
  <asp:BoundField HeaderText="Start date" DataField="startdate" DataFormatString="{0:dd/MM/yyyy}" />
  <asp:BoundField HeaderText="End date" DataField="enddate" DataFormatString="{0:dd/MM/yyyy}" />
</Columns>
</asp:GridView>
</form>
</body>
</html>
