<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.ChartDataPage, dorrador.FrontendSystem.AspSystem" %>
