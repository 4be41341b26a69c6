<%@ Application Codebehind="Global.asax.cs" Inherits="Prestamos.WebApiApplication" Language="C#" %>
