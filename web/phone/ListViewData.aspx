<%@ Page Language="C#" Inherits="dorrador.FrontendSystem.AspMobileControls.PhoneListViewDataPage, dorrador.FrontendSystem.AspMobileControls" %>
