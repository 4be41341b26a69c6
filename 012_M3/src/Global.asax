<%@ Application Codebehind="WebApiApplication.cs" Inherits="M3.WebApiApplication" Language="C#" %>
