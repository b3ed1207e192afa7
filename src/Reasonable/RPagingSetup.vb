Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

' The sort arrows RGridView serves (1x1 transparent GIFs).
<Assembly: System.Web.UI.WebResource("Reasonable.upward.gif", "image/gif")>
<Assembly: System.Web.UI.WebResource("Reasonable.dnward.gif", "image/gif")>

''' <summary>
''' The paging setup of an RGridView: the query SqlPaging runs, the page size and counts, and the
''' texts and styles of the pager, page status, go-to box and rows-per-page list.
''' </summary>
<TypeConverter(GetType(RPagingSetup.RPagingSetupConverter))> _
Public Class RPagingSetup

    Public Class RPagingSetupConverter
        Inherits ExpandableObjectConverter
    End Class

    Public Class GotoPageTexts
        Public lblGoto As String = "Go to page "
        Public btnGoto As String = "Go"
        Public defaultValue As String = ""
    End Class

    Public Class PageStatusTexts
        Public pageText As String = " pages, "
        Public recordText As String = " records"
    End Class

    Public Class NumInPageTexts
        Public FrontText As String = "Show "
        Public RearText As String = " rows per page"
        ''' <summary>The choices of the rows-per-page list, ascending.</summary>
        Public Items As Integer() = New Integer() {5, 10, 20, 50}
        ''' <summary>-1 chooses the entry equal to PageSize.</summary>
        Public SelectedIndex As Integer = -1
        ''' <summary>-1 puts no cap on the choices.</summary>
        Public MaxInPage As Integer = -1
    End Class

    Public PageSize As Integer = 10
    Public InitPage As Integer = 1
    Public SqlConnection As SqlConnection
    Public SortedBy As String = ""
    Public FilterBy As String = ""
    ''' <summary>True until the total is counted again by the next bind.</summary>
    Public ResetCount As Boolean = True
    Public TotalRecords As Integer
    Public ShowAllPages As Boolean
    Public PageNumPerLine As Integer = 10
    Public EnableGotoPage As Boolean
    Public EnableNumInPageControl As Boolean
    Public GotoPageContent As New GotoPageTexts
    Public PageStatusContent As New PageStatusTexts
    Public NumInPageContent As New NumInPageTexts
    Public GotoPageStyle As New Style
    Public GotoPageItemStyle As New Style
    Public PageStatusStyle As New Style
    Public PageStatusItemStyle As New Style
    Public NumInPageStyle As New Style
    Public NumInPageItemStyle As New Style

    Private _sqlCommand As SqlCommand

    ''' <summary>The query to page through; its type, text and parameters are kept apart.</summary>
    Public Property SqlCommand() As SqlCommand
        Get
            Return _sqlCommand
        End Get
        Set(ByVal value As SqlCommand)
            _sqlCommand = value
        End Set
    End Property

    Public ReadOnly Property SqlCommandType() As CommandType
        Get
            If _sqlCommand Is Nothing Then Return CommandType.Text
            Return _sqlCommand.CommandType
        End Get
    End Property

    Public ReadOnly Property SqlCommandText() As String
        Get
            If _sqlCommand Is Nothing Then Return ""
            Return _sqlCommand.CommandText
        End Get
    End Property

    Public ReadOnly Property SqlParameters() As SqlParameterCollection
        Get
            If _sqlCommand Is Nothing Then Return Nothing
            Return _sqlCommand.Parameters
        End Get
    End Property

    Public ReadOnly Property ParametersExists() As Boolean
        Get
            Return _sqlCommand IsNot Nothing AndAlso _sqlCommand.Parameters.Count > 0
        End Get
    End Property

    ''' <summary>SQL-side paging runs once there is a query and a connection to run it on.</summary>
    Public ReadOnly Property EnableSQLPaging() As Boolean
        Get
            Return SqlConnection IsNot Nothing AndAlso SqlCommandText <> ""
        End Get
    End Property

    Public ReadOnly Property VirtualPageCount() As Integer
        Get
            If PageSize <= 0 Then Return 0
            Return CInt(Math.Ceiling(TotalRecords / PageSize))
        End Get
    End Property

End Class
