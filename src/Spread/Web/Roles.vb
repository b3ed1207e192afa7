' Abstract user-control base; subclasses must supply their own BindData implementation.
Imports System.Web.UI

Namespace Web

    Public MustInherit Class Roles
        Inherits UserControl

        Public MustOverride Sub BindData()

    End Class

End Namespace
