<%@ Control Language="VB" Inherits="QuasaDexSite.ForumSettings" %>
<div class="Forum01">
  <asp:Image ID="Avatar" runat="server" AlternateText="Avatar" />
  <label>Avatar <asp:FileUpload ID="AvatarFile" runat="server" /></label>
  <asp:Button ID="UploadButton" runat="server" Text="Save avatar" OnClick="DoUpload" />
  <asp:Label ID="Message" runat="server" />
</div>
