<%@ Control Language="vb" AutoEventWireup="false" Inherits="Verify_Account" %>
