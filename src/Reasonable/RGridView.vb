' Pages a GridView's data in the database rather than in memory. On data binding it builds a
' SqlPaging query from the RPagingSetup, which can be copied from a SqlDataSource, and fetches
' only the current page and, when asked, the total row count. It binds that one-page table to the
' base grid. It replaces the base pager row with its own nested tables: numeric or next/previous
' buttons, a page and record status line, and an optional go-to box with validators. A
' rows-per-page dropdown table is appended as the grid's last child control and rendered after it.
' The setup and the current page index live in session under keys scoped to this page and control.
' DataBound and SetPageIndex write them, and LoadViewState restores them on postback. Every pager
' button, the dropdown and sorting end in DataBind, so each page change runs a fresh query.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Drawing.Design

<DefaultProperty("Text"), ToolboxData("<{0}:RGridView runat=server></{0}:RGridView>")> _
Public Class RGridView
    Inherits System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' Rebuilt from the current setup by initSqlPagingObj on every SQL-paged bind, so the instance
    ''' created in Init is only a placeholder until then.
    ''' </summary>
    Private sqlPagingObj As SqlPaging
    ''' <summary>
    ''' Set only by OnSorting and not saved anywhere, so on a request without a sort click it keeps
    ''' its default value.
    ''' </summary>
    Private _sortDirection As SortDirection
    ''' <summary>
    ''' A 1-based page number. It starts as InitPage in Init, is replaced by the session value in
    ''' LoadViewState, and is changed through SetPageIndex.
    ''' </summary>
    Private _curPageIndex As Integer
    ''' <summary>
    ''' Holds both configuration and running state (TotalRecords, ResetCount, the SQL command). On
    ''' postback LoadViewState may replace the whole object with the copy kept in session, so every
    ''' property that delegates here reads whichever instance is current.
    ''' </summary>
    Private _pagingSetup As New RPagingSetup
    ''' <summary>
    ''' Collects messages passed to setErrorMessage, such as the one for a non-numeric go-to entry.
    ''' </summary>
    Private errorMsgs As New ArrayList

    ''' <summary>
    ''' Treats a session that is new while the browser still sends a session cookie as an ended one:
    ''' the cookie belonged to an earlier session. It returns False when session state is off, when
    ''' the session is old, or when a first visit sends no such cookie.
    ''' </summary>
    Public ReadOnly Property isSessionExpired() As Boolean
        Get
            If Not Me.Context.Session Is Nothing Then
                If Me.Page.Session.IsNewSession Then
                    Dim szCookieHeader As String
                    szCookieHeader = Me.Context.Request.Headers("Cookie")
                    If (Not String.IsNullOrEmpty(szCookieHeader)) AndAlso _
                      (szCookieHeader.IndexOf("ASP.NET_SessionId") >= 0) Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exposes the direction picked by the last OnSorting in this request. The name hides the base
    ''' GridView property of the same name.
    ''' </summary>
    Public ReadOnly Property SortDirection() As SortDirection
        Get
            Return _sortDirection
        End Get
    End Property

#Region "Paging Tab"
#Region "Public Properties"

    ''' <summary>
    ''' Delegated to the paging setup, so the page size travels with the setup object kept in
    ''' session rather than with the base grid's own state.
    ''' </summary>
    <NotifyParentProperty(True), _
Category("Paging"), _
    DefaultValue(GetType(Int32), "10")> _
    Public Overrides Property PageSize() As Integer
        Get
            Return _pagingSetup.PageSize
        End Get
        Set(ByVal value As Integer)
            _pagingSetup.PageSize = value
        End Set
    End Property

    ''' <summary>
    ''' The page a bind jumps to whenever the setup asks for a recount. Init also uses it as the
    ''' starting index.
    ''' </summary>
    <DefaultValue(GetType(Int32), "1")> _
    Public Property InitPage() As Integer
        Get
            Return _pagingSetup.InitPage
        End Get
        Set(ByVal value As Integer)
            _pagingSetup.InitPage = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing this object replaces every paging value at once, including TotalRecords and the
    ''' SQL command, because the grid keeps no separate copies.
    ''' </summary>
    <DesignOnlyAttribute(True), _
        PersistenceModeAttribute(PersistenceMode.InnerProperty), _
        DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content), _
        Category("Paging"), _
        Browsable(True), _
        TypeConverterAttribute(GetType(RPagingSetup.RPagingSetupConverter)), _
        NotifyParentPropertyAttribute(True), _
        EditorAttribute(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property PagingSetup() As RPagingSetup
        Get
            Return _pagingSetup
        End Get
        Set(ByVal value As RPagingSetup)
            _pagingSetup = value
        End Set
    End Property

    ''' <summary>
    ''' 1-based, matching the numbers shown on the pager buttons and passed to getPage.
    ''' </summary>
    Public ReadOnly Property CurPageIndex() As Integer
        Get
            Return _curPageIndex
        End Get
    End Property
    ''' <summary>
    ''' The index is written to session as well as to the field because LoadViewState restores it
    ''' from there on the next postback. In design mode there is no page session, so the index is
    ''' fixed at 1.
    ''' </summary>
    Private Sub SetPageIndex(ByVal PageNum As Integer)
        If Not Me.DesignMode Then
            Page.Session(SessionKey("pageIndex")) = PageNum
            _curPageIndex = PageNum
        Else
            _curPageIndex = 1
        End If
    End Sub
#End Region
#End Region

#Region "Text Display"
    ''' <summary>
    ''' Gets or sets the text.
    ''' </summary>
    ''' <value>The text.</value>
    <Category("Appearance"), _
    Bindable(True), _
    DefaultValue(""), _
    Localizable(False)> _
    Property Text() As String
        Get
            ' A value never set yields an empty string rather than Nothing.
            Dim s As String = CStr(ViewState("Text"))
            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property
#End Region

#Region "DataBinding"
    ''' <summary>
    ''' The value passes straight to the base. When SQL paging is on, OnDataBinding later overwrites
    ''' whatever was set here with the one-page DataTable.
    ''' </summary>
    Public Overrides Property DataSource() As Object
        Get
            Return MyBase.DataSource
        End Get

        Set(ByVal Value As Object)
            If (Not Value Is Nothing) AndAlso (Not Value.GetType().Equals(GetType(DataTable))) Then
            End If
            MyBase.DataSource = Value
        End Set
    End Property


    ''' <summary>
    ''' Must run after OnDataBinding has copied any SqlDataSource into the setup, since it reads
    ''' connection, command type, text, sort and filter from there. Parameters are copied only for
    ''' stored procedures. A setup that declares parameters but holds none is treated as lost
    ''' session state, and the bind stops with an exception.
    ''' </summary>
    Private Sub initSqlPagingObj()
        sqlPagingObj = New SqlPaging
        sqlPagingObj.SqlConnection = _pagingSetup.SqlConnection
        sqlPagingObj.PageSize = Me.PageSize

        If _pagingSetup.SqlCommandType = CommandType.StoredProcedure Then
            If _pagingSetup.ParametersExists = True AndAlso _pagingSetup.SqlParameters Is Nothing Then
                Throw New Exception("Session expire please reload the page.")
            End If
            sqlPagingObj.Parameters = _pagingSetup.SqlParameters
        End If

        sqlPagingObj.CommandType = _pagingSetup.SqlCommandType
        sqlPagingObj.CommandText = _pagingSetup.SqlCommandText
        sqlPagingObj.SortedBy = _pagingSetup.SortedBy
        sqlPagingObj.FilterBy = _pagingSetup.FilterBy

    End Sub

    ''' <summary>
    ''' Design mode binds nothing at all. At run time the source may first be turned into a
    ''' SqlCommand on the setup. With SQL paging, a single page is then fetched and bound through
    ''' the base. Without it, ordinary GridView binding runs on the current DataSource.
    ''' </summary>
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Dim objTimeChecker As New TimeChecker
        objTimeChecker.start("OnDataBinding:")
        If Me.DesignMode = True Then

        Else
            ' The exact-type test means a class derived from SqlDataSource is not converted here.
            If Not Me.DataSource Is Nothing AndAlso Me.DataSource.GetType().Equals(GetType(SqlDataSource)) Then
                Dim sqlds As SqlDataSource = Me.DataSource
                _pagingSetup.SqlConnection = New SqlConnection(sqlds.ConnectionString)
                Dim sqlCmd As New SqlCommand(sqlds.SelectCommand, _pagingSetup.SqlConnection)
                ' Any select command type other than StoredProcedure is sent as plain text.
                sqlCmd.CommandType = IIf(sqlds.SelectCommandType = SqlDataSourceCommandType.StoredProcedure, CommandType.StoredProcedure, CommandType.Text)
                ' Each parameter takes the value it has now (a control's, a query string's...), as the
                ' data source itself would select with.
                Dim values As System.Collections.Specialized.IOrderedDictionary = sqlds.SelectParameters.GetValues(Me.Context, sqlds)
                Dim para As Parameter
                For Each para In sqlds.SelectParameters
                    ' A parameter whose current value is Nothing is given DBNull, so SqlClient
                    ' sends it as SQL NULL instead of leaving it unsupplied.
                    sqlCmd.Parameters.AddWithValue(para.Name, If(values(para.Name), DBNull.Value))
                Next
                _pagingSetup.SqlCommand = sqlCmd
            End If

            If _pagingSetup.EnableSQLPaging Then
                initSqlPagingObj()
                If _pagingSetup.ResetCount Then
                    ' A recount also sends the grid back to InitPage, so a changed query never
                    ' opens on a page number beyond its new end.
                    SetPageIndex(Me.InitPage)
                End If

                Dim totalrecords As Integer = 0
                ' totalrecords is filled by getPage. It is stored only when a count was asked for;
                ' otherwise the TotalRecords from an earlier bind, restored from session, keeps
                ' driving the pager.
                Dim pageTable As DataTable = sqlPagingObj.getPage(Me.CurPageIndex, _pagingSetup.ResetCount, totalrecords)

                If _pagingSetup.ResetCount Then
                    _pagingSetup.TotalRecords = totalrecords
                End If

                ' An empty page still gets one blank row so the grid renders its rows and pager,
                ' and the grid is disabled so that row cannot be acted on.
                If pageTable.Rows.Count = 0 Then
                    'add empty row.
                    pageTable.Rows.Add(pageTable.NewRow())
                    Me.Enabled = False
                Else
                    Me.Enabled = True
                End If
                Me.DataSource = pageTable

                Dim objBindTimeChecker As New TimeChecker
                objBindTimeChecker.start("OnDataBinding before Bind:")
                MyBase.OnDataBinding(e)
                ' Cleared only after the base bind, so later binds in this and following requests
                ' (page clicks, sorting) skip the count query until something sets the flag again.
                _pagingSetup.ResetCount = False
                objBindTimeChecker.stop()

            Else
                MyBase.OnDataBinding(e)
            End If

            objTimeChecker.stop()
        End If

    End Sub
#End Region

#Region "Init Pager Table"
    Public Sub setErrorMessage(ByVal errorMsg As String)
        errorMsgs.Add(errorMsg)
    End Sub

    ''' <summary>
    ''' The dropdown's selected text becomes the page size, and the grid restarts at page 1, since
    ''' the old page number may not exist at the new size.
    ''' </summary>
    Private Sub OnChangeNumInPage(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender.GetType().Equals(GetType(DropDownList)) Then
            Dim ddl As DropDownList = CType(sender, DropDownList)
            Me.PagingSetup.PageSize = ddl.SelectedValue
            startPaging(1)
        End If
    End Sub
    ''' <summary>
    ''' On paging button clicked handler.
    ''' </summary>
    Private Sub OnPaging(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim PageNum As Integer = 0
        ' Text pager buttons carry their target page in CommandArgument, set by createLinkButton.
        ' The row selection is cleared because the rows now differ.
        If sender.GetType().Equals(GetType(LinkButton)) Then
            PageNum = CType(sender, LinkButton).CommandArgument()
            startPaging(PageNum)
            SelectedIndex = -1
        ElseIf sender.GetType().Equals(GetType(Button)) AndAlso CType(sender, Button).CommandArgument = "GotoPage" Then
            'btn goto
            Dim strTextNum As String = ""
            ' The go-to box is read from the top pager row only for Top. Bottom and TopAndBottom
            ' both read the bottom row.
            If PagerSettings.Position = PagerPosition.Top Then
                strTextNum = CType(Me.TopPagerRow.FindControl("txtGoto"), TextBox).Text
            Else
                strTextNum = CType(Me.BottomPagerRow.FindControl("txtGoto"), TextBox).Text
            End If

            ' Non-numeric input only records a message and leaves the page unchanged.
            If Not IsNumeric(strTextNum) Then
                Me.setErrorMessage("Please input a number.")
            Else
                PageNum = CInt(strTextNum)
                ' Out-of-range numbers are clamped. With 7 pages, entering 12 goes to page 7 and
                ' entering 0 goes to page 1.
                If PageNum < 1 Then
                    PageNum = 1
                ElseIf PageNum > Me._pagingSetup.VirtualPageCount Then
                    PageNum = Me._pagingSetup.VirtualPageCount
                End If
                startPaging(PageNum)
                SelectedIndex = -1
            End If
        Else
            ' Any other sender type, including a Button whose CommandArgument is not "GotoPage",
            ' is rejected with an exception.
            Throw New Exception("Control :" + sender.ToString() + " does not supported for paging.(Only 'Link btn pager' and 'Go to btn pager' is supported)")
        End If

    End Sub

    ''' <summary>
    ''' ImageButton.Click uses ImageClickEventArgs, so this overload is the one AddHandler binds in
    ''' createImageButton.
    ''' </summary>
    Private Sub OnPaging(ByVal sender As Object, ByVal e As ImageClickEventArgs)
        Dim PageNum As Integer = CType(sender, ImageButton).CommandArgument()
        startPaging(PageNum)
        SelectedIndex = -1
    End Sub

    Public Sub GotoPage(ByVal PageNum As Integer)
        startPaging(PageNum)
    End Sub

    ''' <summary>
    ''' Page numbers of zero or below become page 1. The upper end is not checked here, so callers
    ''' clamp it themselves, as the go-to handler does. DataBind then runs OnDataBinding, which
    ''' fetches the chosen page.
    ''' </summary>
    Private Sub startPaging(ByVal pageNum As Integer)
        Dim objTimeChecker As New TimeChecker
        objTimeChecker.start("OnPaging:")
        If pageNum > 0 Then
            SetPageIndex(pageNum)
        Else
            SetPageIndex(1)
        End If
        DataBind()
        objTimeChecker.stop()
    End Sub

    ''' <summary>
    ''' Selects the image or text setting and the ID prefix that createPageButton uses.
    ''' </summary>
    Private Enum PagingType
        Numeric
        FirstPage
        NextPage
        PrevPage
        LastPage
    End Enum

    ''' <summary>
    ''' Pager rows are rebuilt only when SQL paging is on. The first cell's default buttons are
    ''' replaced by a full-width table with one cell each for the buttons, the status and the go-to
    ''' box. Header rows get the sort arrow and lose the link on any "RowNumber" column.
    ''' </summary>
    Protected Overrides Sub OnRowCreated(ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.Pager AndAlso Me._pagingSetup.EnableSQLPaging Then

            Dim objTimeChecker As New TimeChecker
            objTimeChecker.start("OnRowCreated:")

            'when gridview display pager, add a table contain 2 tables(one for pager btns another for page status);
            Dim paginfo As RPagingSetup = Me._pagingSetup


            Dim parentTable As New Table
            Dim parentTR As New TableRow
            Dim parentTD As New TableCell


            Dim table As New Table()
            Dim tr As New TableRow()
            Dim td As New TableCell

            'generate numeric pager buttons.
            If Me.PagerSettings.Mode = PagerButtons.Numeric Or Me.PagerSettings.Mode = PagerButtons.NumericFirstLast Then
                ' Numeric and NumericFirstLast share the block-of-numbers layout. The First and
                ' Last buttons are added inside createLinkPagerTable.
                parentTD.Controls.Add(createLinkPagerTable())
                parentTD.ApplyStyle(Me.PagerStyle)

                parentTR.Controls.Add(parentTD)
            End If

            'generate next prev(|<<   <   >   >>|) buttons
            If Me.PagerSettings.Mode = PagerButtons.NextPrevious Or Me.PagerSettings.Mode = PagerButtons.NextPreviousFirstLast Then
                ' The same cell object as the numeric branch is reused; the pager modes exclude
                ' each other, so only one branch fills it.
                parentTD.Controls.Add(createNextPrevTable())
                parentTD.ApplyStyle(Me.PagerStyle)
                parentTR.Controls.Add(parentTD)

            End If

            'generate page status.
            parentTD = New TableCell
            ' A fresh cell is needed here so the status sits in its own column beside the buttons.
            parentTD.Controls.Add(createPageStatusTable())
            ''apply style defined at RPagingSetup.
            parentTD.ApplyStyle(_pagingSetup.PageStatusItemStyle)
            parentTR.Controls.Add(parentTD)

            'generate goto page    
            If paginfo.EnableGotoPage AndAlso paginfo.VirtualPageCount > 1 Then
                ' The go-to box appears only when it is enabled and there are at least two pages.
                parentTD = New TableCell
                parentTD.Controls.Add(createGotoPageTable())
                parentTR.ApplyStyle(paginfo.GotoPageItemStyle)
                parentTR.Controls.Add(parentTD)

            End If

            ''  generate num in pages.
            'by code, this has been done at Override OnLoad().

            parentTable.Controls.Add(parentTR)
            parentTable.Width = Unit.Percentage(100)
            With e.Row
                ' The base pager's own controls are cleared first, so only this table shows in the
                ' row.
                .Cells(0).Controls.Clear()
                .Cells(0).Controls.Add(parentTable)
            End With
            paginfo = Nothing
            objTimeChecker.stop()

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            If Not String.IsNullOrEmpty(_pagingSetup.SortedBy) Then
                AddSortImage(e.Row)
            End If

            Dim rowNumKey As String = "RowNumber"
            ' A column whose sort field or header text is "RowNumber" keeps its header but cannot
            ' be clicked. The cast is safe because findHeaderColNum matches only cells whose first
            ' control is a LinkButton.
            Dim colNum As Integer = findHeaderColNum(rowNumKey, e.Row)
            If colNum >= 0 Then
                CType(e.Row.Cells(colNum).Controls(0), LinkButton).Enabled = False
                CType(e.Row.Cells(colNum).Controls(0), LinkButton).Visible = False

            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one row in this order: First, previous-block, a nested table of page numbers wrapped
    ''' every PageNumPerLine, next-block, Last. Pages come in blocks of PageButtonCount (or all
    ''' pages with ShowAllPages) containing the current page. With no pages, a single disabled "1"
    ''' is shown.
    ''' </summary>
    Private Function createLinkPagerTable() As Table
        Dim linkTable As New Table
        Dim trow As New TableRow, tcell As TableCell
        Dim start As Integer
        Dim newpageNum As Integer

        Dim paginfo As RPagingSetup = Me._pagingSetup
        If paginfo.VirtualPageCount > 0 Then
            newpageNum = 0
            tcell = New TableCell
            If Me.PagerSettings.Mode = PagerButtons.NumericFirstLast AndAlso paginfo.VirtualPageCount > 1 Then
                'First page button
                tcell.Controls.Add(createPageButton(1, PagerSettings.FirstPageText, PagingType.FirstPage))
            End If

            trow.Controls.Add(tcell)

            Dim numInLine As Integer = 0
            If paginfo.ShowAllPages Then 'show all pages.
                numInLine = paginfo.VirtualPageCount
            Else
                numInLine = Me.PagerSettings.PageButtonCount
            End If
            start = 0
            ' VB's "/" divides as Double, so the exact-multiple test below works. With 10 per
            ' block, page 23 gives 2.3, so start is 21. Page 20 gives exactly 2, so start is 11.
            ' Page 1 gives 0.1, so start is 1. Blocks are therefore 1-10, 11-20, 21-30.
            Dim group As Double = Me._curPageIndex / numInLine
            Dim floorNum As Integer = CInt(Math.Floor(group))

            If (floorNum = group) Then
                If floorNum > 0 Then
                    start = (floorNum - 1) * numInLine + 1
                Else
                    start = 1
                End If
            Else
                start = floorNum * numInLine + 1
            End If

            ' An index past the last page shows the final full block instead. With 25 pages and 10
            ' per block, index 31 gives start 31, which becomes 16, so pages 16-25 are shown.
            If start > paginfo.VirtualPageCount Then
                start = paginfo.VirtualPageCount - numInLine + 1
            End If

            ' The block is cut at the last page. With start 21 and 25 pages, finish is 25.
            Dim finish As Integer = start + numInLine - 1
            If finish > paginfo.VirtualPageCount Then
                finish = paginfo.VirtualPageCount
            End If

            Dim tempStart As Integer

            'Previous page button
            If Not paginfo.ShowAllPages Then
                If start > 1 Then
                    ' The previous-block button targets the first page of the block before. Start
                    ' 21 leads to 11; a result below 1 becomes 1.
                    tempStart = start - numInLine
                    If tempStart < 1 Then
                        tempStart = 1
                    End If

                    tcell = New TableCell
                    tcell.Controls.Add(createPageButton(tempStart, Me.PagerSettings.PreviousPageText, PagingType.PrevPage))
                    trow.Controls.Add(tcell)
                End If
            End If

            Dim innerTable As New Table
            Dim innerTR As New TableRow
            Dim numInLinePage As Integer = (finish - start + 1)
            Dim numPerLine As Integer = paginfo.PageNumPerLine

            'Generating normal page buttons.
            If numPerLine = 0 Then
                Throw New ArgumentException("Number of Pager per line must be greater than 0")
            End If

            For k As Integer = 0 To numInLinePage - 1
                ' With PageNumPerLine 5, k = 5 and k = 10 close the current inner row, so 12
                ' numbers render as rows of 5, 5 and 2.
                If k Mod numPerLine = 0 AndAlso k <> 0 Then
                    innerTable.Rows.Add(innerTR)
                    innerTR = New TableRow()
                End If

                tcell = New TableCell()
                newpageNum = start + k
                ' The current page is plain text rather than a button, so it cannot be clicked
                ' again.
                If Me._curPageIndex = newpageNum Then
                    Dim lbText As New LiteralControl(newpageNum)
                    lbText.ApplyStyleSheetSkin(Me.Page)

                    tcell.Controls.Add(lbText)
                Else
                    tcell.Controls.Add(createPageButton(newpageNum, CStr(newpageNum), PagingType.Numeric))
                End If

                innerTR.Controls.Add(tcell)
            Next
            innerTable.Controls.Add(innerTR)

            tcell = New TableCell()
            tcell.Controls.Add(innerTable)
            trow.Controls.Add(tcell)

            'Next page button
            If Not paginfo.ShowAllPages Then

                ' After the loop newpageNum equals finish, so the next-block button appears only
                ' when pages remain beyond this block. Its target is the next block's start,
                ' clamped to the last page: 21 + 10 = 31 becomes 25 when there are 25 pages.
                If paginfo.VirtualPageCount > newpageNum Then
                    Dim tempNum As Integer = start + numInLine
                    If tempNum > paginfo.VirtualPageCount Then
                        tempNum = paginfo.VirtualPageCount
                    End If

                    tcell = New TableCell
                    tcell.Controls.Add(createPageButton(tempNum, Me.PagerSettings.NextPageText, PagingType.NextPage))
                    trow.Controls.Add(tcell)
                End If
            End If

            If Me.PagerSettings.Mode = PagerButtons.NumericFirstLast AndAlso paginfo.VirtualPageCount > 1 Then
                'Last page button
                tcell = New TableCell
                tcell.Controls.Add(createPageButton(paginfo.VirtualPageCount, Me.PagerSettings.LastPageText, PagingType.LastPage))

                trow.Controls.Add(tcell)
            End If

            trow.ApplyStyle(Me.PagerStyle)
            linkTable.Rows.Add(trow)

        Else
            'when there is no page, display only one disabled pager btn.
            Dim btn As LinkButton
            ' The number 1 is passed as the text too and converted to "1".
            btn = createPageButton(1, 1, PagingType.Numeric)
            btn.Enabled = False

            tcell = New TableCell()
            tcell.Controls.Add(btn)
            trow.Controls.Add(tcell)
            linkTable.Rows.Add(trow)
        End If

        paginfo = Nothing

        Return linkTable
    End Function
    ''' <summary>
    ''' Previous and Next step by one page and are left out at the ends. In NextPreviousFirstLast
    ''' mode, First and Last are always added. With zero pages, Last targets page 0, which
    ''' startPaging turns into page 1.
    ''' </summary>
    Private Function createNextPrevTable() As Table
        Dim prevNextTable As New Table
        Dim trow As New TableRow, tcell As TableCell


        Dim curPage As Integer = CurPageIndex
        Dim paginfo As RPagingSetup = Me._pagingSetup

        If Me.PagerSettings.Mode = PagerButtons.NextPreviousFirstLast Then
            tcell = New TableCell
            tcell.Controls.Add(createPageButton(1, PagerSettings.FirstPageText, PagingType.FirstPage))
            trow.Controls.Add(tcell)
        End If

        If curPage > 1 Then
            'Prev page button
            tcell = New TableCell
            tcell.Controls.Add(createPageButton(curPage - 1, PagerSettings.PreviousPageText, PagingType.PrevPage))
            trow.Controls.Add(tcell)
        End If

        If curPage < paginfo.VirtualPageCount Then
            'Next page button
            tcell = New TableCell
            tcell.Controls.Add(createPageButton(curPage + 1, PagerSettings.NextPageText, PagingType.NextPage))
            trow.Controls.Add(tcell)
        End If

        If Me.PagerSettings.Mode = PagerButtons.NextPreviousFirstLast Then
            'Last page button
            tcell = New TableCell
            tcell.Controls.Add(createPageButton(paginfo.VirtualPageCount, PagerSettings.LastPageText, PagingType.LastPage))

            trow.Controls.Add(tcell)
        End If

        trow.ApplyStyle(Me.PagerStyle)

        prevNextTable.Rows.Add(trow)
        paginfo = Nothing
        Return prevNextTable
    End Function

    ''' <summary>
    ''' createGotoPageControls returns label, textbox and button first, then the validators. The
    ''' first three share one row, and every validator is stacked in a nested table in a second row
    ''' under them.
    ''' </summary>
    Private Function createGotoPageTable() As Table

        Dim table As New Table()
        Dim tr2 As New TableRow()
        Dim td As New TableCell()
        Dim paginfo As RPagingSetup = Me._pagingSetup
        'add left side btn and textbox ,validate & validationsummary.

        Dim datas() As System.Web.UI.Control = createGotoPageControls(paginfo.GotoPageContent.lblGoto, _
                                                        paginfo.GotoPageContent.btnGoto, _
                                                        paginfo.GotoPageContent.defaultValue, _
                                                        paginfo.GotoPageStyle)
        Dim j As Integer
        For j = 0 To 2
            td = New TableCell()
            td.Controls.Add(datas(j))
            td.ApplyStyle(paginfo.GotoPageItemStyle)
            tr2.ApplyStyle(paginfo.GotoPageItemStyle)
            tr2.Controls.Add(td)
        Next

        Dim tableValidate As New Table
        For j = 3 To datas.GetUpperBound(0)
            Dim tdValidate As New TableCell
            Dim trValidate As New TableRow
            tdValidate.Controls.Add(datas(j))
            tdValidate.ApplyStyle(paginfo.GotoPageItemStyle)
            trValidate.Controls.Add(tdValidate)
            trValidate.ApplyStyle(paginfo.GotoPageItemStyle)
            tableValidate.Controls.Add(trValidate)

        Next
        tableValidate.CellPadding = 0
        tableValidate.CellSpacing = 0

        td.ApplyStyle(paginfo.GotoPageItemStyle)
        tr2.ApplyStyle(paginfo.GotoPageItemStyle)
        tr2.Controls.Add(td)

        table.Controls.Add(tr2)

        tr2 = New TableRow()
        td = New TableCell
        td.Controls.Add(tableValidate)
        ' Spans the label, textbox and button cells, so validator messages line up beneath them.
        td.ColumnSpan = 3
        tr2.ApplyStyle(paginfo.GotoPageItemStyle)
        tr2.Controls.Add(td)


        table.Controls.Add(tr2)

        paginfo = Nothing
        Return table
    End Function

    ''' <summary>
    ''' Image URLs take priority over text for First, Last, Next and Previous. Numeric buttons fall
    ''' out of the Select to the plain link below. The distinct ID prefixes keep two buttons that
    ''' target the same page apart, for example "FTxt1" and "ILink1".
    ''' </summary>
    Private Function createPageButton(ByVal pageNum As Integer, ByVal pageText As String, ByVal pageType As PagingType) As WebControl
        Select Case pageType
            Case PagingType.Numeric

            Case PagingType.FirstPage
                If Not PagerSettings.FirstPageImageUrl = "" Then
                    Return createImageButton(pageNum, PagerSettings.FirstPageImageUrl, "FImg")
                Else
                    Return createLinkButton(pageNum, pageText, "FTxt")
                End If
            Case PagingType.LastPage
                If Not PagerSettings.LastPageImageUrl = "" Then
                    Return createImageButton(pageNum, PagerSettings.LastPageImageUrl, "LImg")
                Else
                    Return createLinkButton(pageNum, pageText, "LTxt")
                End If

            Case PagingType.NextPage
                If Not PagerSettings.NextPageImageUrl = "" Then
                    Return createImageButton(pageNum, PagerSettings.NextPageImageUrl, "NImg")
                Else
                    Return createLinkButton(pageNum, pageText, "NTxt")
                End If
            Case PagingType.PrevPage
                If Not PagerSettings.PreviousPageImageUrl = "" Then
                    Return createImageButton(pageNum, PagerSettings.PreviousPageImageUrl, "PImg")
                Else
                    Return createLinkButton(pageNum, pageText, "PTxt")
                End If
            Case Else
                Throw New Exception("Only PagingType enum accepted")
        End Select

        Return createLinkButton(pageNum, pageText, "ILink")

    End Function
    ''' <summary>
    ''' CommandArgument carries the page number that OnPaging reads back. The handler is attached
    ''' each time the pager is built, so a button recreated on postback can raise its click.
    ''' </summary>
    Private Function createLinkButton(ByVal pageNum As Integer, ByVal pageText As String, ByVal IDinit As String) As LinkButton
        Dim lnkbtn As New LinkButton()
        lnkbtn.Text = pageText
        lnkbtn.CommandArgument = CStr(pageNum)
        lnkbtn.ApplyStyle(Me.PagerStyle)
        AddHandler lnkbtn.Click, AddressOf OnPaging
        lnkbtn.ID = IDinit + CStr(pageNum)
        Return lnkbtn

    End Function

    ''' <summary>
    ''' Works like createLinkButton, but its clicks reach the ImageClickEventArgs overload of
    ''' OnPaging.
    ''' </summary>
    Private Function createImageButton(ByVal pageNum As Integer, ByVal imgUrl As String, ByVal IDinit As String) As ImageButton
        Dim imgbtn As New ImageButton()
        imgbtn.CommandArgument = CStr(pageNum)
        imgbtn.ImageUrl = imgUrl 'e.g. ImageUrl="~/Images/Something.gif". 

        imgbtn.ApplyStyle(Me.PagerStyle)
        AddHandler imgbtn.Click, AddressOf OnPaging
        imgbtn.ID = IDinit + CStr(pageNum)
        Return imgbtn

    End Function

    ''' <summary>
    ''' Returns exactly five controls in a fixed order: label, textbox, button, format validator,
    ''' range validator. createGotoPageTable depends on indexes 0-2 being the first three.
    ''' </summary>
    Private Function createGotoPageControls(ByVal gotoText As String, ByVal gotoBtnText As String, _
                                            ByVal defaultValue As String, ByVal gotoStyle As Style) As System.Web.UI.Control()
        Dim ctrls(4) As Control

        Dim lblGoto As New Label()
        lblGoto.ID = "lblGoto"
        lblGoto.Text = gotoText
        ctrls(0) = lblGoto
        lblGoto.ApplyStyle(gotoStyle)
        lblGoto.ApplyStyle(Me.PagerStyle)

        Dim intNumLen As Integer
        Dim txtGoto As New TextBox()
        txtGoto.ID = "txtGoto"
        txtGoto.Text = defaultValue
        intNumLen = CStr(Me._pagingSetup.VirtualPageCount).Length()

        ' The width allows 10 pixels per digit of the page count, with at least 30. For 1234 pages
        ' that is 4 digits, so 40 pixels; for 7 pages, 10 becomes 30. MaxLength uses the same
        ' digit count.
        txtGoto.Width = intNumLen * 10
        If txtGoto.Width.Value < 30 Then
            'min = 30
            txtGoto.Width = 30
        End If

        txtGoto.MaxLength = intNumLen
        txtGoto.ToolTip = "Go to the page you entered."
        txtGoto.ApplyStyle(Me.PagerStyle)

        ctrls(1) = txtGoto

        Dim btnGoto As New Button()
        btnGoto.Text = gotoBtnText
        btnGoto.ID = "btnGoto"
        btnGoto.CommandArgument = "GotoPage"
        ' The button and both validators share the "vggoto" group, so only the go-to button
        ' triggers them and other postbacks on the page are not blocked.
        btnGoto.ValidationGroup = "vggoto"
        btnGoto.ApplyStyle(Me.PagerStyle)
        btnGoto.ApplyStyle(gotoStyle)

        AddHandler btnGoto.Click, AddressOf OnPaging
        ctrls(2) = btnGoto

        Dim valdnNum As New System.Web.UI.WebControls.RegularExpressionValidator()
        valdnNum.ErrorMessage = "Please enter a number."
        ' A RegularExpressionValidator must match the whole value, so only digits pass. An empty
        ' box is not checked by either validator.
        valdnNum.ValidationExpression = "[0-9]*"
        valdnNum.Display = ValidatorDisplay.Dynamic
        valdnNum.ControlToValidate = txtGoto.ClientID
        valdnNum.ValidationGroup = "vggoto"
        valdnNum.EnableClientScript = True
        valdnNum.ApplyStyle(Me.PagerStyle)
        valdnNum.ApplyStyle(gotoStyle)
        valdnNum.Font.Size = FontUnit.Smaller
        valdnNum.ForeColor = Drawing.Color.Red
        ctrls(3) = valdnNum

        Dim valpage As New System.Web.UI.WebControls.RangeValidator()
        ' Accepts integers from 1 to the page count. With 25 pages the message reads "(1-25)".
        valpage.ErrorMessage = "Please enter a valid range.(1-" + CStr(Me._pagingSetup.VirtualPageCount) + ")"
        valpage.MinimumValue = CStr(1)
        valpage.MaximumValue = CStr(Me._pagingSetup.VirtualPageCount)
        valpage.Display = ValidatorDisplay.Dynamic
        valpage.ControlToValidate = txtGoto.ClientID
        valpage.ApplyStyle(Me.PagerStyle)
        valpage.ApplyStyle(gotoStyle)
        valpage.Font.Size = FontUnit.Smaller
        valpage.Type = ValidationDataType.Integer
        valpage.ForeColor = Drawing.Color.Red

        valpage.ValidationGroup = "vggoto"
        valpage.EnableClientScript = True
        ctrls(4) = valpage

        Return ctrls

    End Function

    ''' <summary>
    ''' Yields the page count with its page text, two non-breaking spaces, and the record count with
    ''' its record text. FormatNumber with 0 decimals groups digits by culture, for example 1,234.
    ''' </summary>
    Private Function createPageStatusCtrl() As System.Web.UI.Control()
        'create Control
        Dim lblStatus As New System.Web.UI.WebControls.Label()
        lblStatus.Text = FormatNumber(Me.PagingSetup.VirtualPageCount, 0) + Me.PagingSetup.PageStatusContent.pageText
        lblStatus.ApplyStyle(Me.PagerStyle)
        lblStatus.ApplyStyle(_pagingSetup.PageStatusStyle)

        Dim litSpace As New LiteralControl("&nbsp;&nbsp;")

        Dim lblRecord As New Label
        lblRecord.Text = FormatNumber(Me.PagingSetup.TotalRecords, 0) + Me.PagingSetup.PageStatusContent.recordText
        lblRecord.ApplyStyle(Me.PagerStyle)
        lblRecord.ApplyStyle(_pagingSetup.PageStatusStyle)

        lblStatus.ApplyStyle(_pagingSetup.PageStatusStyle)

        lblStatus.ApplyStyle(Me.PagerStyle)

        Dim items(2) As System.Web.UI.Control
        items(0) = lblStatus
        items(1) = litSpace
        items(2) = lblRecord

        Return items

    End Function
    Private Function createPageStatusTable() As Table
        Dim table As New Table()
        Dim tr As New TableRow()
        Dim td As New TableCell()

        'add page controls.
        Dim i As Integer

        Dim datas() As System.Web.UI.Control = createPageStatusCtrl()
        For i = 0 To datas.GetUpperBound(0)
            td.Controls.Add(datas(i))
            tr.Controls.Add(td)
        Next
        tr.ApplyStyle(_pagingSetup.PageStatusItemStyle)
        table.Controls.Add(tr)
        Return table
    End Function


    ''' <summary>
    ''' The dropdown shows each configured size below the total record count, stopping at the first
    ''' size above MaxInPage (-1 means no cap). With sizes 10, 20, 50, 100 and 45 records you get 10
    ''' and 20; with MaxInPage 15 only 10. If the records fit in the first size, only that size is
    ''' offered.
    ''' </summary>
    Private Function createNumInPageCtrl(Optional ByVal setNum As Integer = 0) As System.Web.UI.Control()

        Dim lblFront As New Label
        lblFront.Text = Me.PagingSetup.NumInPageContent.FrontText
        ' setNum suffixes the IDs ("front0", "list0", "rear0") so that more than one of these
        ' tables can exist side by side.
        lblFront.ID = "front" + CStr(setNum)

        lblFront.ApplyStyle(Me.PagerStyle)
        lblFront.ApplyStyle(_pagingSetup.NumInPageStyle)

        Dim ddl As New DropDownList
        Dim items() As Integer = Me.PagingSetup.NumInPageContent.Items
        Dim selIndex As Integer = Me.PagingSetup.NumInPageContent.SelectedIndex
        Dim numRecords As Integer = Me.PagingSetup.TotalRecords
        Dim numMaxInPage As Integer = Me.PagingSetup.NumInPageContent.MaxInPage

        ddl.ID = "list" + CStr(setNum)
        ' With no sizes or no records, the dropdown stays empty and does not post back.
        If Not items Is Nothing AndAlso items.Length > 0 AndAlso numRecords > 0 Then

            If numRecords <= items(0) Then
                ddl.Items.Add(CStr(items(0)))

            Else
                Dim j As Integer
                For j = 0 To items.Length - 1
                    If items(j) < numRecords Then

                        If items(j) <= numMaxInPage Or numMaxInPage = -1 Then
                            ddl.Items.Add(CStr(items(j)))
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If

            ' A configured SelectedIndex wins. Otherwise the entry equal to the current PageSize
            ' is selected, falling back to the first entry.
            If selIndex <> -1 Then
                ddl.SelectedIndex = selIndex
            Else
                'specific selectedIndex
                ddl.SelectedIndex = 0
                Dim i As Integer
                For i = 0 To ddl.Items.Count - 1
                    If CDbl(ddl.Items(i).Text) = Me.PagingSetup.PageSize Then
                        ddl.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If

            AddHandler ddl.SelectedIndexChanged, AddressOf OnChangeNumInPage
            ddl.AutoPostBack = True
        End If

        lblFront.ApplyStyle(Me.PagerStyle)
        lblFront.ApplyStyle(_pagingSetup.NumInPageStyle)

        Dim lblRear As New Label
        lblRear.Text = Me.PagingSetup.NumInPageContent.RearText
        lblRear.ID = "rear" + CStr(setNum)

        lblRear.ApplyStyle(Me.PagerStyle)
        lblRear.ApplyStyle(_pagingSetup.NumInPageStyle)

        Dim ctrls(2) As System.Web.UI.Control
        ctrls(0) = lblFront
        ctrls(1) = ddl
        ctrls(2) = lblRear
        Return ctrls

    End Function

    ''' <summary>
    ''' Puts the label, dropdown and label into one cell of a one-row table styled with
    ''' NumInPageItemStyle.
    ''' </summary>
    Private Function createNumInPageTable(Optional ByVal setNum As Integer = 0) As Table
        Dim table As New Table()
        Dim tr As New TableRow()
        Dim td As New TableCell()
        Dim i As Integer

        'add page controls.
        Dim datas() As System.Web.UI.Control = createNumInPageCtrl(setNum)
        For i = 0 To datas.GetUpperBound(0)
            td.Controls.Add(datas(i))
            tr.Controls.Add(td)
        Next
        tr.ApplyStyle(_pagingSetup.NumInPageItemStyle)

        table.Controls.Add(tr)

        Return table
    End Function
#End Region


#Region "Sorting"
    ''' <summary>
    ''' Finds the number of the column whose header matches the given field
    ''' </summary>
    ''' <param name="searchFor"></param>
    ''' <param name="headerRow"></param>
    ''' <returns>returns the matching column number, or -1</returns>
    Private Function findHeaderColNum(ByVal searchFor As String, ByVal headerRow As GridViewRow) As Integer
        ' Only the first word of searchFor is compared, so "Name desc" looks for "Name". It is
        ' checked case-insensitively against each sortable header's sort expression, then its
        ' text, and the first match wins.
        Dim headerColIndex As Integer = -1
        Dim lnkHeader As LinkButton
        Dim fieldName As String = searchFor.Split(" "c)(0)
        For i As Integer = 0 To headerRow.Cells.Count - 1

            ' Only a header whose first control is a LinkButton (a sortable header) can match;
            ' template and other headers are skipped.
            If headerRow.Cells(i).Controls.Count > 0 AndAlso TypeOf headerRow.Cells(i).Controls(0) Is LinkButton Then
                lnkHeader = CType(headerRow.Cells(i).Controls(0), LinkButton)
                If fieldName.ToLower().Equals(lnkHeader.CommandArgument.ToLower()) Then
                    headerColIndex = i
                    Exit For
                ElseIf fieldName.ToLower().Equals(lnkHeader.Text.ToLower()) Then
                    headerColIndex = i
                    Exit For
                End If
            End If
        Next
        Return headerColIndex
    End Function

    ''' <summary>
    ''' Adds the sort image to the appropriate column's header
    ''' </summary>
    ''' <param name="headerRow"></param>
    Private Sub AddSortImage(ByRef headerRow As GridViewRow)
        ' The arrow goes on the column found for SortedBy. An expression containing " asc" shows
        ' the upward image; anything else shows the downward one. Both images are web resources
        ' embedded with this control's assembly.
        Dim sortColNum As Integer
        Dim sortBy As String = Me._pagingSetup.SortedBy

        sortColNum = findHeaderColNum(sortBy, headerRow)
        If -1 = sortColNum Then
            Exit Sub
        End If

        Dim sortImage As New Image()

        If sortBy.ToLower().Contains(" asc") Then
            sortImage.ImageUrl = Page.ClientScript.GetWebResourceUrl(Me.GetType(), "Reasonable.upward.gif")
            sortImage.AlternateText = "Ascending Order"
        Else
            sortImage.ImageUrl = Page.ClientScript.GetWebResourceUrl(Me.GetType(), "Reasonable.dnward.gif")
            sortImage.AlternateText = "Descending Order"
        End If

        headerRow.Cells(sortColNum).Controls.Add(sortImage)
    End Sub
#End Region


#Region "Event handlers"
    ''' <summary>
    ''' Saving the setup after every bind lets the next postback's LoadViewState restore
    ''' TotalRecords, the SQL command and the sort. On postbacks the rows-per-page table is also
    ''' built from the refreshed total.
    ''' </summary>
    Private Sub RGridView_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DataBound
        Dim objTimeChecker As New TimeChecker
        objTimeChecker.start("RGridView_DataBound:")

        If Not Me.DesignMode Then
            Me.Page.Session(SessionKey("PagingSetup")) = Me.PagingSetup
        End If

        If Page.IsPostBack AndAlso PagingSetup.EnableNumInPageControl AndAlso PagingSetup.TotalRecords > 1 Then
            AddNumInPageTableToBase()
        End If
        objTimeChecker.stop()

    End Sub

    ''' <summary>
    ''' Event handler for initializing events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub RGridView_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Paging is forced on so the base grid creates pager rows for OnRowCreated to fill.
        ' InitPage serves as the index until a session value is restored.
        Dim objTimeChecker As New TimeChecker
        objTimeChecker.start("RGridView_Init:")
        Me.AllowPaging = True
        Me.EnableViewState = True
        sqlPagingObj = New SqlPaging()
        _curPageIndex = Me.InitPage
        objTimeChecker.stop()
    End Sub

    ''' <summary>
    ''' Runs only on postbacks that carry view state, which is when the session copies are reloaded.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(savedState)
        ' The paging setup and page index live in session, not view state. After a session ends,
        ' or before this grid was bound in the session, the setup keeps its defaults.
        If Not isSessionExpired AndAlso Not Me.Page.Session(SessionKey("PagingSetup")) Is Nothing Then
            _pagingSetup = Me.Page.Session(SessionKey("PagingSetup"))
        End If

        If Not Me.Page.Session("sqlPagingDetail") Is Nothing Then
        End If
        If Not Me.Page.Session("RGridViewDetail") Is Nothing Then
        End If

        ' The saved page index replaces the InitPage value set in Init.
        If Not Me.Page.Session(SessionKey("pageIndex")) Is Nothing Then
            'pageIndex
            _curPageIndex = Me.Page.Session(SessionKey("pageIndex"))
        End If
    End Sub

    ''' <summary>
    ''' The session key of a value of this grid on this page, so that other grids and pages keep
    ''' their own paging state.
    ''' </summary>
    Private Function SessionKey(ByVal name As String) As String
        ' Joins the page's app-relative path, the control's UniqueID and the value name with "#",
        ' for example "~/Default.aspx#Grid1#pageIndex".
        Return Me.Page.AppRelativeVirtualPath & "#" & Me.UniqueID & "#" & name
    End Function

    ''' <summary>
    ''' Makes the pager rows at the configured positions visible even if the base grid hid them.
    ''' </summary>
    Private Sub RGridView_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Me.PagerSettings.Position = PagerPosition.TopAndBottom Then
            If Not Me.TopPagerRow Is Nothing Then
                Me.TopPagerRow.Visible = True
            End If
            If Not Me.BottomPagerRow Is Nothing Then
                Me.BottomPagerRow.Visible = True
            End If
            ' This request's pager rows already exist, so the smaller count takes effect on the
            ' pager built on a later request.
            Me.PagerSettings.PageButtonCount = 3    ' Gridview 自带Pager默认为10；
        ElseIf Me.PagerSettings.Position = PagerPosition.Top Then
            If Not Me.TopPagerRow Is Nothing Then
                Me.TopPagerRow.Visible = True
            End If
        ElseIf Me.PagerSettings.Position = PagerPosition.Bottom Then
            If Not Me.BottomPagerRow Is Nothing Then
                Me.BottomPagerRow.Visible = True
            End If

        End If
    End Sub
#End Region


#Region "Override Sorting"

    ''' <summary>
    ''' With SQL paging, a click on the column already sorted ascending switches it to descending;
    ''' any other click sorts ascending. "Name asc" becomes "Name desc", then "Name asc" again; a
    ''' click on Price gives "Price asc". The grid rebinds before the base Sorting event is raised.
    ''' </summary>
    Protected Overrides Sub OnSorting(ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        If Me._pagingSetup.EnableSQLPaging Then
            Dim objTimeChecker As New TimeChecker
            objTimeChecker.start("OnSorting:")
            Dim SortExpression As String = e.SortExpression()
            Dim sortText As String = Me._pagingSetup.SortedBy

            If sortText IsNot Nothing AndAlso sortText.ToLower().Contains(SortExpression.ToLower()) AndAlso sortText.ToLower().Contains(" asc") Then
                SortExpression = SortExpression + " desc"
                _sortDirection = SortDirection.Descending
            Else
                SortExpression = SortExpression + " asc"
                _sortDirection = SortDirection.Ascending
            End If
            Me._pagingSetup.SortedBy = SortExpression
            Me.DataBind()
            objTimeChecker.stop()
        End If

        MyBase.OnSorting(e)
    End Sub
#End Region

    ''' <summary>
    ''' Runs on every load. TotalRecords here comes from the setup restored in LoadViewState, or
    ''' from the defaults on a first request.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If PagingSetup.EnableNumInPageControl AndAlso PagingSetup.TotalRecords > 1 Then
            AddNumInPageTableToBase()
        End If
    End Sub

    ''' <summary>
    ''' The outer table takes the grid's Width, so the grid and the rows-per-page table below it
    ''' share one width.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If PagingSetup.EnableNumInPageControl AndAlso PagingSetup.TotalRecords > 1 Then
            writer.AddAttribute(HtmlTextWriterAttribute.Width, Me.Width.ToString())
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            writer.RenderBeginTag(HtmlTextWriterTag.Td)
            ' Mono's GridView renders only its own table, so the rows-per-page table (the last
            ' child) is taken out and rendered after it.
            Dim numInPageTable As Control = Me.Controls(Me.Controls.Count - 1)
            Me.Controls.Remove(numInPageTable)
            MyBase.Render(writer)
            numInPageTable.RenderControl(writer)
            writer.RenderEndTag()
            writer.RenderEndTag()
            writer.RenderEndTag()
        Else
            MyBase.Render(writer)
        End If
    End Sub

    ''' <summary>
    ''' The grid is set to full width, and the table is appended as the last child control, which is
    ''' the position Render takes it from.
    ''' </summary>
    Public Sub AddNumInPageTableToBase(Optional ByVal setNum As Integer = 0)
        Me.Width = Unit.Percentage(100)
        Dim table As New Table()
        Dim tr As New TableRow()
        Dim td As New TableCell()

        td.Controls.Add(createNumInPageTable(setNum))
        tr.Controls.Add(td)
        table.Controls.Add(tr)

        td.ApplyStyle(Me.PagingSetup.NumInPageItemStyle)
        table.ApplyStyle(PagingSetup.NumInPageStyle)
        table.Width = Unit.Percentage(100)
        Me.Controls.Add(table)
    End Sub

    Public Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderBeginTag(writer)
    End Sub

    Public Overrides Sub RenderEndTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderEndTag(writer)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

    End Sub

End Class
