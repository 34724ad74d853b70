<%@ Application Codebehind="Global.asax.vb" Inherits="PasswordstateSelfDestruct.MvcApplication" Language="VB" %>
