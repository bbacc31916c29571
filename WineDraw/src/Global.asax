<%@ Application Codebehind="Global.asax.vb" Inherits="WineDraw.MvcApplication" Language="VB" %>
