<%@ Application Codebehind="Global.asax.cs" Inherits="Documentos.WebApiApplication" Language="C#" %>
