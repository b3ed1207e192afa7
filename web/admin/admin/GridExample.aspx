<%@ Page Language="vb" AutoEventWireup="true" %>
<%@ Register TagPrefix="rg" Namespace="Reasonable" Assembly="Reasonable" %>
<script runat="server">
    ' The grid control's example: the countries table, paged and sorted on the SQL side.
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPostBack Then
            Grid.PagingSetup.EnableNumInPageControl = True
            Grid.DataSource = Countries
            Grid.DataBind()
        End If
    End Sub

    ' The grid sorts on the SQL side itself; GridView asks the page to handle the event too.
    Sub Grid_Sorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
    End Sub
</script>
<html>
<head><title>Grid example</title></head>
<body>
<form id="form1" runat="server">
<asp:SqlDataSource ID="Countries" runat="server" ConnectionString="<%$ ConnectionStrings:DefConnStr %>"
    SelectCommand="SELECT country_id, country FROM NewsLetterSystem_Country ORDER BY country" />
<rg:RGridView ID="Grid" runat="server" AllowSorting="true" PageSize="10" OnSorting="Grid_Sorting" />
</form>
</body>
</html>
