<%@ Page Language="C#" Inherits="dorrador.FrontendSystem.AspSystem.ListViewDataPage, dorrador.FrontendSystem.AspSystem" %>
