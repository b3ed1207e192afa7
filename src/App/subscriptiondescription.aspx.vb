Partial Class Management_Subscription_SubscriptionDescription
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
End Class
