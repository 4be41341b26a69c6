<%@ Application Codebehind="Global.asax.cs" Inherits="ServGenerales.WebApiApplication" Language="C#" %>
