<%@ WebService Language="C#" Class="samm_web.firma" %>
