<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.ListViewDataPage, dorrador.FrontendSystem.AspSystem" %>
