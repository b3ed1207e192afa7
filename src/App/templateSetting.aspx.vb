' Gives the page typed access to the request's profile and application object by casting the
' untyped values held on the current Context.
Imports System.Web

Partial Public Class templateSetting
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            ' CType throws an InvalidCastException if the running application object is not of
            ' this type.
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

End Class
