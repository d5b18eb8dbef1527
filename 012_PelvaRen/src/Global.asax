<%@ Application Inherits="PelvaRen.WebApiApplication" Language="C#" %>
