<%@ Page Language="vb" AutoEventWireup="false" Inherits="MyAccount_UserSetting" %>

<%@ Import Namespace="System.IO" %> 
<%@ Import Namespace="System.Text" %> 
<%@ Import Namespace="System.ComponentModel" %>
<%@ Import Namespace="System.Configuration" %> 
<%@ Import Namespace="System.Web" %>

<%@ Register TagPrefix="Spread" Namespace="Spread" Assembly="Spread" %>
<%@ Register TagPrefix="uc1" TagName="UserOptionBanner" Src="~/DesktopModules/Spread/useroptionbanner.ascx" %>
<%@ Register TagPrefix="uc1" TagName="UserSetting" Src="~/DesktopModules/Spread/user_setting.ascx" %>


<html lang="en">
<head>

<!-- Custom Styles for this template -->
<link href="/CMN_IncludeFiles/CSS/StratusLibrary.css" rel="stylesheet" type="text/css">
<link href="/CMN_IncludeFiles/CSS/Spread/MyAccount.css" rel="stylesheet" type="text/css">

<!-- For the newly designed Member Center page -->
<link href="/Member_Center/CSS/Member_Center_Styles.css" rel="stylesheet" type="text/css">

<style type="text/css">
    a.link-color { text-decoration: underline; }
    .btn { width: 25px; }
</style>

<script type="text/javascript" src="/CMN_IncludeFiles/Script/MyAcct.js"></script>
</head>
<BODY bgColor="white" leftMargin="0" topMargin="0">
<form id="form1" runat="server">

<!-- ****************************************************************************** -->
<!-- ***************************** NAV BAR CELL ************************************* -->
	<DIV align="center">
    <uc1:UserOptionBanner ID="UserOptionBanner1" runat="server" />
    </DIV>
<!-- **************************** END NAV BAR CELL ********************************** -->
<!-- ******************************************************************************** -->

<!-- ****************************************************************************** -->
<!-- ******************************  CONTENT CELL *********************************** -->

            <div align='center'>               
 			<uc1:UserSetting ID="UserSetting1" runat="server" />
           </div>
	
<!-- ******************************  END CONTENT CELL ******************************* -->
<!-- ******************************************************************************** -->

</table></TD></TR>
</form>

<!-- ********************************** FOOTER ************************************** -->
<!-- ********************************* END FOOTER ************************************ -->
