' Holds application-wide state in the My namespace: one shared page reference and a nested class
' with a static password setting.
Imports System.Web.HttpContext
Imports System.Web.HttpSessionState
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Web
Imports System.Web.HttpUtility
Imports System
Imports System.Net.Mail

Namespace My
    ''' <summary>
    ''' BETA - Please report bugs
    ''' </summary>
    Partial Module MyFunctions


#Region "app variables"
        ''' <summary>
        ''' A module field, so a single value is shared by every caller in the application domain.
        ''' </summary>
        Public Page As Web.UI.Page

        Class Globals
            ''' <summary>
            ''' Shared, so code reads it as Globals.Password without creating an instance.
            ''' </summary>
            Public Shared Password As String = "YOUR_PASSWORD"
        End Class

#End Region

    End Module
End Namespace
