Partial Public Class Management_Subscription_AddSubscription
    Inherits System.Web.UI.Page

End Class
