<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/empresa.Master" Title="Ingreso" Inherits="samm_web.ingreso" %>
<asp:Content ContentPlaceHolderID="cph_general" runat="server">Ingreso (stand-in)</asp:Content>
