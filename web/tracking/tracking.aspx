<%@ Page Language="C#" Inherits="tracking" %>
