<%@ Page Language="C#" AutoEventWireup="false" Inherits="samm_web.logout" %>
<html><body>Sesion finalizada</body></html>
