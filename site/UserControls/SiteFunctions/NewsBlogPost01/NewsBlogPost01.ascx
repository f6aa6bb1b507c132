<%@ Control Language="VB" AutoEventWireup="false" Inherits="QuasaDexSite.NewsBlogPost01" %>
<div class="NewsBlogPost">
<h2 class="NewsBlogPostHeader"><%= Post.HeaderText %></h2>
<div class="NewsBlogPostPublished"><%= Post.PublishedText %> <span class="NewsBlogPostCategory"><%= Post.CategoryName %></span></div>
<div class="NewsBlogPostPost"><asp:PlaceHolder ID="Body" runat="server" /></div>
<div class="NewsBlogPostFooter"><%= Post.CommentCount %> <%= Post.Permalink %></div>
<asp:PlaceHolder ID="ShareHolder" runat="server" />
</div>
