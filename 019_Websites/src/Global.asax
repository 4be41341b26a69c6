<%@ Application Codebehind="Global.asax.cs" Inherits="Websites.WebApiApplication" Language="C#" %>
