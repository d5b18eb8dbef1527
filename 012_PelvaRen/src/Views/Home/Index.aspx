<%@ Page Language="C#" Inherits="System.Web.Mvc.ViewPage" %>
<!DOCTYPE html>
<html>
<head><title><%: ViewBag.Title %></title></head>
<body><h1>PelvaRen</h1><p>LoRa node data API: <a href="api/LoRaNodeSettings">api/LoRaNodeSettings</a></p></body>
</html>
