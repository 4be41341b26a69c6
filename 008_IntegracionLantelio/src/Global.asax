<%@ Application Codebehind="Global.asax.cs" Inherits="IntegracionLantelio.WebApiApplication" Language="C#" %>
