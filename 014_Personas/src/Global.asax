<%@ Application Codebehind="Global.asax.cs" Inherits="Personas.WebApiApplication" Language="C#" %>
