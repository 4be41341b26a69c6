<%@ Application Codebehind="Global.asax.cs" Inherits="Logistica.WebApiApplication" Language="C#" %>
