Partial Class admin_Spread_EditTempCat
    Inherits System.Web.UI.Page
End Class
