<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalleRia.Example.DefaultPage" %>
<%@ Register TagPrefix="rr" Namespace="RalleRia" Assembly="RalleRia" %>
<%@ Register TagPrefix="rrmenu" Namespace="RalleRia.DHTMLMenu" Assembly="RalleRia" %>
<%@ Register TagPrefix="rrtabs" Namespace="RalleRia.DHTMLTabs" Assembly="RalleRia" %>
<%@ Register TagPrefix="ex" Namespace="RalleRia.Example" Assembly="RalleRia.Example" %>
<!DOCTYPE html>
<html>
<head><title>RalleRia controls</title></head>
<body style="font-family: arial; font-size: 10pt;">
<form id="Form1" runat="server">
  <rrmenu:DropDownMenu id="MainMenu" runat="server" />

  <h3>Events raised by the last post back</h3>
  <p><asp:Label id="EventLog" runat="server" EnableViewState="false" /></p>

  <table cellpadding="4">
    <tr><td>PercentageBar</td><td><rr:PercentageBar id="Bar" runat="server" /></td></tr>
    <tr><td>DateControl</td><td><rr:DateControl id="DateBox" runat="server" MinimumYear="2000" MaximumYear="2030" /></td></tr>
    <tr><td>ColourPicker</td><td><rr:ColourPicker id="Colour" runat="server" ColourIncrement="20" /></td></tr>
    <tr><td>TextBox</td><td><rr:TextBox id="Notes" runat="server" TextMode="MultiLine" AcceptsTab="true" /></td></tr>
    <tr><td>DropDownListSearch</td><td><rr:DropDownListSearch id="CountrySearch" runat="server" onkeyup="this.title = this.value;" />
      <asp:DropDownList id="Countries" runat="server">
        <asp:ListItem>Austria</asp:ListItem><asp:ListItem>California</asp:ListItem>
        <asp:ListItem>Canada</asp:ListItem><asp:ListItem>Denmark</asp:ListItem>
      </asp:DropDownList></td></tr>
    <tr><td>PreloadImages</td><td><rr:PreloadImages id="Preloader" runat="server" /></td></tr>
    <tr><td>RolloverImage</td><td><rr:RolloverImage id="Rollover" runat="server" alt="rollover"
      DefaultImageURL="images/off.svg" MouseOverImageURL="images/on.svg" /></td></tr>
    <tr><td>Tabs</td><td>
      <rrtabs:Tabs id="TabStrip" runat="server">
        <rrtabs:TabPage runat="server" Caption="First">The first tab.</rrtabs:TabPage>
        <rrtabs:TabPage runat="server" Caption="Second">The second tab.</rrtabs:TabPage>
        <rrtabs:TabPage runat="server" Caption="Third">The third tab.</rrtabs:TabPage>
      </rrtabs:Tabs></td></tr>
    <tr><td>Button, ConfirmButton</td><td>
      <ex:Box id="Box" runat="server"><rr:Button id="SaveButton" runat="server" Text="Save" CssClass="Save" ShowIdiotMessage="true" /></ex:Box>
      <rr:ConfirmButton id="DeleteButton" runat="server" Text="Delete" /></td></tr>
  </table>
</form>
</body>
</html>
