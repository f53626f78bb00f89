<%@ Page AutoEventWireup="false" Inherits="pop3_aspnet.frmMessage" %>
<style>
.divMessage { font-size: large; font-weight: bold }
.div1 { font-weight: bold; margin-top: 0.5em }
.div2 { margin-left: 1em }
.div3 { margin-left: 2em }
</style>
