<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/empresa.Master" Inherits="samm_web.ejemplo" %>
<asp:Content ContentPlaceHolderID="cph_general" runat="server"><asp:Label ID="lbl_numeros" runat="server" /></asp:Content>
