' Declares this page's server controls and two typed accessors that cast the request's profile and
' application objects to concrete types, shadowing the base members of the same name.
Partial Public Class admin_AdminAnnouncement
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents EditAnnouncementToPublic As Spread.Web.Announcements
    Protected WithEvents EditAnnouncementToSpreader As Spread.Web.Announcements
    Protected WithEvents Table3 As System.Web.UI.WebControls.Table
    Protected WithEvents pnlEditAnctPublic As System.Web.UI.WebControls.Panel

    Protected Shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            ' DirectCast throws an InvalidCastException if the context profile is of another type.
            Return DirectCast(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            ' DirectCast throws an InvalidCastException if the application object is of another
            ' type.
            Return DirectCast(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

End Class
