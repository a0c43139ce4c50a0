<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.BusinessTasks.Base.BaseAddressImport.wfBaseVCardImportProcess, dorrador.BusinessTasks.Base.BaseAddressImport" %>
