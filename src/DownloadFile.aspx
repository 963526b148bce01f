<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DownloadFile.aspx.vb" Inherits="Inventory_DownloadFile" %>
