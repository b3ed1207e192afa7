<%@ Page Language="C#" Inherits="OpenTracking" %>
