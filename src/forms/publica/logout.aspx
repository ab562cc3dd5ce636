<%@ Page Language="C#" AutoEventWireup="false" Inherits="samm_web.logout" %>
<!DOCTYPE html>
<html><body>Sesion finalizada</body></html>
