<%@ Page AutoEventWireup="false" Inherits="pop3_aspnet.frmDeleteMessage" %>
