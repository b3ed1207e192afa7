Imports System.Web
Imports System.Web.UI

Namespace Web

''' <summary>
''' Declares no members; derived user controls supply all behaviour.
''' </summary>
Public MustInherit Class SiteSettings
    Inherits UserControl

End Class

End Namespace
