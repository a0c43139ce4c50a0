<%@ Page Language="C#" Inherits="dorrador.FrontendSystem.AspSystem.ChartDataPage, dorrador.FrontendSystem.AspSystem" %>
