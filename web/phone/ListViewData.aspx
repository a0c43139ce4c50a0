<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspMobileControls.PhoneListViewDataPage, dorrador.FrontendSystem.AspMobileControls" %>
