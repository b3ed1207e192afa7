<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/SpreaderMaster.Master" Inherits="Spread.subscription.Manager.ConfirmReceive" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>Thank you: you have confirmed that you receive our mails.</h3>
</asp:Content>
