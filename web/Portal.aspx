<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendApp.WebPortal.Base.WPPage, dorrador.FrontendApp.WebPortal.Base" %>
