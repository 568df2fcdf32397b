<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="ResultPrintPreview.aspx.vb" Inherits="LabResult_ResultPrintPreview" EnableViewState="false" %>
