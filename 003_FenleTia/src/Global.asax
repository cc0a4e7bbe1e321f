<%@ Application Codebehind="Global.asax.cs" Inherits="FenleTia.MvcApplication" Language="C#" %>
