Imports System.Data.SqlClient

Imports System.Data

Public Class SqlPaging


    ''' <summary>
    ''' mSQL holds the query text or stored procedure name. mSortExpression is filled by extractSQL;
    ''' once it is non-empty, getPage skips extraction, so later changes to CommandText or SortedBy
    ''' are not parsed again.
    ''' </summary>
    Private mSQL As String
    Private mSortExpression As String

    Private _CommandType As CommandType = CommandType.Text
    ''' <summary>
    ''' This is the query with any trailing ORDER BY cut off. getPagingSql and getTotalCount wrap it
    ''' as the body of a CTE named TmpTable.
    ''' </summary>
    Private _modifiedSQL As String = ""
    Private _parameters As SqlClient.SqlParameterCollection
    ''' <summary>
    ''' These are the column output names joined by commas with no spaces, produced by
    ''' purifySelectedFields. They become the outer SELECT list of the paging query, so the
    ''' RowNumber helper column stays out of the result.
    ''' </summary>
    Private _selectedFields As String = ""
    ''' <summary>
    ''' This is the number of rows per page. getPage turns it into the half-open RowNumber range
    ''' [readFrom, readTo).
    ''' </summary>
    Private _PageSize As Integer = 10

    Private _connStr As String

    ''' <summary>
    ''' This is an optional template command. getPage clones it rather than changing it, so the
    ''' stored command keeps its own state between calls.
    ''' </summary>
    Private _cmd As SqlClient.SqlCommand = Nothing
    Private _conn As SqlClient.SqlConnection = Nothing

    Private _sortedBy As String = ""
    Private _filterBy As String = ""


    Public Property ModifiedSQL() As String
        Get
            Return _modifiedSQL
        End Get
        Set(ByVal Value As String)
            _modifiedSQL = Value
        End Set
    End Property

    Public Property PageSize() As Integer
        Get
            Return _PageSize
        End Get
        Set(ByVal Value As Integer)
            _PageSize = Value
        End Set
    End Property


    Public Property CommandText() As String
        Get
            Return mSQL
        End Get
        Set(ByVal Value As String)
            mSQL = Value
        End Set
    End Property


    Public Property ConnectionString() As String
        Get
            Return _conn.ConnectionString
        End Get
        Set(ByVal Value As String)
            ' Each assignment builds a new connection object that replaces _conn. Any connection
            ' set earlier through SqlConnection is dropped.
            _conn = New SqlConnection(Value)
        End Set
    End Property

    Public Property CommandType() As System.Data.CommandType
        Get
            Return _CommandType
        End Get
        Set(ByVal Value As CommandType)
            _CommandType = Value
        End Set
    End Property


    Public Property SqlCommand() As SqlClient.SqlCommand
        Get
            Return _cmd
        End Get
        Set(ByVal Value As SqlClient.SqlCommand)
            ' Value must not be Nothing, because its members are read at once. Its type and text
            ' are copied into this object's properties, and getPage reads those rather than the
            ' command itself.
            _cmd = Value

            ' CommandType is always equals to command type in SQLCommand
            CommandType = Value.CommandType
            CommandText = Value.CommandText
            ' Parameters are taken over only for stored procedures. For text commands the query is
            ' rebuilt by getPagingSql, which uses no parameters.
            If Value.CommandType = CommandType.StoredProcedure Then
                Parameters = Value.Parameters
            End If
        End Set
    End Property

    Public Property Parameters() As SqlClient.SqlParameterCollection
        Get
            Return _parameters
        End Get
        Set(ByVal Value As SqlClient.SqlParameterCollection)
            _parameters = Value

        End Set
    End Property

    Public Property SqlConnection() As SqlClient.SqlConnection
        Get
            Return _conn
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            _conn = Value
        End Set
    End Property

    '/**
    ' * Get and set SortedBy Field.
    ' * @property SortedBy Field,Name to be Sort
    ' */
    Public Property SortedBy() As String
        Get
            Return _sortedBy
        End Get
        Set(ByVal Value As String)
            ' Assigning Nothing is ignored, so the getter never returns Nothing. An empty string
            ' means the ORDER BY in the query, or the first selected column, decides the order.
            If Not Value Is Nothing Then
                _sortedBy = Value
            End If
        End Set
    End Property

    Public Property FilterBy() As String
        Get
            Return _filterBy
        End Get
        Set(ByVal Value As String)
            ' The filter text is appended after WHERE in both the page and count queries. It must
            ' be a predicate over the column names that the CTE exposes.
            If Not Value Is Nothing Then
                _filterBy = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This parses mSQL once to fill mSortExpression, _modifiedSQL and _selectedFields, all of
    ''' which getPagingSql needs. Sort order is chosen in this priority: SortedBy, then the query's
    ''' own ORDER BY, then the first selected column.
    ''' </summary>
    Private Sub extractSQL()
        '//  support     select a,b from tbName where ....  sort by a,b
        '    support     select * from tbName where ....  sort by A      ( A is selected from select statement)
        '    not support select * from tbName where ....  (no order by)

        If _CommandType <> CommandType.Text Then
            Throw New ArgumentException("Only Command Text could extract SQL")
        End If

        If Not String.IsNullOrEmpty(mSQL) Then

            Dim sortBegin As Integer = 0
            Dim selectBegin As Integer = 0
            Dim FromBegin As Integer = 0

            ' The keyword positions are found in a lowercase copy so the search ignores case. The
            ' original mSQL is then cut at those positions to keep its casing. Each IndexOf finds
            ' the first occurrence, even inside a longer identifier.
            Dim tempStr As String = mSQL.ToLower()
            selectBegin = tempStr.IndexOf("select")
            FromBegin = tempStr.IndexOf("from")
            sortBegin = tempStr.IndexOf("order by")

            ' A FROM at position 0 is rejected as well, since FROM must come after the SELECT
            ' list.
            If (selectBegin < 0 Or FromBegin <= 0) Then
                Throw New ArgumentException("SQL Should contain both SELECT and FROM keyword")
            End If

            ' The offset 9 skips "order by" plus one space, and 7 skips "select" plus one space.
            ' Example: in "select a,b from t order by a", sortBegin is 18, so the sort text starts
            ' at 27 ("a"). Selected fields start at 7, and FromBegin is 11.
            Dim SortExpressionBeginPtr As Integer = sortBegin + 9
            Dim selectedFieldStartPtr As Integer = selectBegin + 7

            ' An explicit SortedBy wins over the query's ORDER BY. The ORDER BY is still cut off,
            ' because SQL Server rejects ORDER BY inside a CTE body unless TOP or similar is
            ' present.
            If Not String.IsNullOrEmpty(_sortedBy) Then
                mSortExpression = _sortedBy
                If sortBegin > 0 Then
                    _modifiedSQL = mSQL.Substring(0, sortBegin)
                Else
                    _modifiedSQL = mSQL
                End If
            ElseIf sortBegin > 0 Then
                '// get Sort Expression from SQL.
                mSortExpression = mSQL.Substring(SortExpressionBeginPtr)
                '// select and order by both exist.
                _modifiedSQL = mSQL.Substring(0, sortBegin)
            Else
                '// no order by. order by selected fields.
                Dim tempSel As String
                ' This takes the text between "select " and "from". In the example above that is
                ' "a,b " with its trailing space.
                tempSel = mSQL.Substring(selectedFieldStartPtr, FromBegin - selectedFieldStartPtr)

                If String.IsNullOrEmpty(tempSel) Then
                    Throw New ArgumentException("Nothing SELECTED in SQL")
                End If

                If tempSel.Contains(",") Then
                    ' Only the first selected column becomes the sort key. For "a,b " this is "a".
                    mSortExpression = tempSel.Split(New Char() {","c})(0)
                Else
                    mSortExpression = tempSel
                End If

                ' A star cannot serve as a ROW_NUMBER ordering, so "select * ..." with no ORDER BY
                ' and no SortedBy stops here.
                If mSortExpression.Contains("*") Then
                    Throw New ArgumentException("Sorting Expression cannot be '*'. Please select one or more of column to use paging.")
                End If

                _modifiedSQL = mSQL
                'extract first selected field or order by selected field.
            End If

            If String.IsNullOrEmpty(mSortExpression) Then
                Throw New ArgumentException("Sorting Expression Must exist. Please order by or select one or more of column to use paging. ( * is not allowed)")
            End If

            ' The sort text goes through the same cleanup as the field list. Table prefixes and
            ' aliases are removed, but an " asc" or " desc" suffix on the first entry is kept,
            ' because ORDER BY needs it.
            mSortExpression = purifySelectedFields(mSortExpression)

            ' extract selected fields
            _selectedFields = mSQL.Substring(selectedFieldStartPtr, FromBegin - 1 - selectedFieldStartPtr)
            ' The -1 drops the character just before FROM. For "select a,b from t" this yields
            ' "a,b". Each field is then reduced to its output name so the outer SELECT can name
            ' the CTE's columns.
            _selectedFields = purifySelectedFields(_selectedFields)
        End If
    End Sub


    ''' <summary>
    ''' Remove any . and as and asc and desc in Selected Fields string. 
    ''' 
    ''' this functions will transform "zz as display, ss.id, ff asc" into "display,id,ff"
    ''' </summary>
    ''' <param name="rawSelectedFields"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function purifySelectedFields(ByVal rawSelectedFields As String) As String

        ' The input is split on commas. Each piece is reduced to the text after " as " or, failing
        ' that, after the first dot, then cut at its first inner space. The pieces are rejoined
        ' with commas.
        Dim fields As String()
        ' A comma only counts when it is past position 0. A single field, or one starting with a
        ' comma, is kept as one whole entry.
        If rawSelectedFields.IndexOf(",") > 0 Then
            fields = rawSelectedFields.Split(New Char() {","c})
        Else
            ReDim fields(0)
            fields(0) = rawSelectedFields
        End If


        Dim length As Integer = fields.Length

        Dim tmpResult(length - 1) As String

        Dim i, location As Integer
        'remove as or .
        For i = 0 To length - 1
            ' Only lowercase " as " surrounded by spaces is matched, and everything after it is
            ' kept. Example: "zz as display" becomes "display". When there is no alias, a dotted
            ' name keeps the part after its first dot, so "ss.id" becomes "id".
            location = fields(i).IndexOf(" as ")
            If location > 0 Then
                tmpResult(i) = fields(i).Substring(location + 4)
            Else
                location = fields(i).IndexOf(".")
                If location > 0 Then
                    tmpResult(i) = fields(i).Substring(location + 1)
                Else
                    tmpResult(i) = fields(i)
                End If
            End If

            'remove asc or desc
            location = tmpResult(i).IndexOf(" ")
            ' Only a space past index 0 counts. A piece that still starts with a space, such as "
            ' ff asc" split from a list, has its first space at 0 and is kept whole.
            If location > 0 Then

                ' keep it for mSortExpression
                If Not (tmpResult(0).ToLower().Contains(" asc") Or tmpResult(0).ToLower().Contains(" desc")) Then
                    tmpResult(i) = tmpResult(i).Substring(0, location)
                End If
            End If
        Next

        ' The entries are joined with no spaces. A one-entry array skips the loop and returns that
        ' entry alone.
        Dim result As String = ""
        For i = 0 To length - 2
            result = result & tmpResult(i) & ","
        Next

            result = result & tmpResult(length - 1)
            Return result
    End Function


    ''' <summary>
    ''' getPagingSql
    ''' 
    ''' 
    ''' get <b> Paging SQL </b> which is used to get required page record.
    ''' 
    ''' every time call getPage function(or method), It will call this function to get sql.
    '''  
    '''  
    Private Function getPagingSql(ByVal readFrom As Integer, ByVal readTo As Integer) As String

        ' The inner query numbers the filtered CTE rows by mSortExpression. The outer query keeps
        ' rows with RowNumber in [readFrom, readTo). Because the filter sits inside, before
        ' numbering, row numbers count only the rows that pass FilterBy.
        Dim template As String = "With TmpTable as ( {0} )" & _
                                 "SELECT {1} FROM (Select *,ROW_NUMBER() OVER (order by {2})as RowNumber " & _
                                 "from TmpTable {3} ) as TMP WHERE RowNumber >= {4} and RowNumber < {5}"

        ' Both guards need extractSQL to have run first. getPage ensures this for text commands.
        If String.IsNullOrEmpty(mSortExpression) Then
            Throw New ArgumentException("No Sort Expression")
        End If

        If String.IsNullOrEmpty(_modifiedSQL) Then
            Throw New ArgumentException("No ModifiedSQL")
        End If

        Dim filterCondition As String = ""
        If Not String.IsNullOrEmpty(_filterBy) Then
            filterCondition = " WHERE " & _filterBy
        End If

        ' The placeholders are filled in this order: CTE body, outer column list, ordering,
        ' optional WHERE clause, and the inclusive start and exclusive end row numbers.
        Return String.Format(template, _modifiedSQL, _selectedFields, mSortExpression, filterCondition, readFrom, readTo)

    End Function

    ''' <summary>
    ''' get Connection
    ''' 
    ''' return connection object used in this funtion. It will find from Sqlconnection and Connection String
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getConnection() As SqlConnection
        ' An existing _conn is returned itself, not a copy. getPage's Finally block therefore
        ' closes that shared object after every page.
        Dim conn As SqlConnection

        If _conn Is Nothing Then
            If _connStr Is Nothing Then
                Throw New ArgumentException("Connection String is missing")
            End If
            conn = New SqlConnection(_connStr)
        Else
            conn = _conn
        End If
        Return conn
    End Function


    ''' <summary>
    ''' getPage function(or method)
    ''' 
    ''' 
    ''' get <b> required page datatable </b> 
    ''' 
    ''' </summary>
    ''' <param name="PageNo"></param>
    ''' <param name="needGetCount"></param>
    ''' <param name="totalCount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPage(ByVal PageNo As Integer, ByVal needGetCount As Boolean, ByRef totalCount As Integer) As DataTable
        ' CommandText must be set for both text and stored procedure modes.
        If String.IsNullOrEmpty(CommandText) Then
            Throw New ArgumentException("Query String not init yet.")
        End If

        ' Extraction runs only while no sort expression exists, and only for text. Stored
        ' procedures get their ordering through the orderBy parameter.
        If (CommandType = CommandType.Text AndAlso String.IsNullOrEmpty(mSortExpression)) Then
            extractSQL()
        End If

        Dim readFrom As Integer = 0
        Dim readTo As Integer = 0

        ' Example: PageNo 3 with PageSize 10 gives readFrom 21 and readTo 31, which selects rows
        ' 21 to 30. A PageNo of 0 or less gives a range that ends at or below 1, so no rows come
        ' back.
        readFrom = PageSize * (PageNo - 1) + 1
        readTo = readFrom + PageSize
        Dim conn As SqlConnection = getConnection()

        Dim cmd As SqlCommand
        If SqlCommand Is Nothing Then
            cmd = New SqlCommand()
        Else
            ' Working on a clone leaves the stored template command untouched by the connection
            ' and parameter changes below.
            cmd = SqlCommand.Clone()
        End If


        Select Case CommandType
            Case CommandType.Text

                If CommandText = "" Then
                    Throw New ArgumentException("No Command Text Provided.")

                Else
                    ' The text command's content is replaced entirely by the generated paging
                    ' query. CommandText itself stays unchanged for the next page.
                    cmd.CommandText = getPagingSql(readFrom, readTo)
                    cmd.CommandType = CommandType.Text
                    cmd.Connection = conn
                End If


            Case CommandType.StoredProcedure

                If CommandText = "" Then
                    Throw New ArgumentException("No Command Text Provided.")

                Else
                    ' The procedure is called with the caller's parameters plus readFrom, readTo,
                    ' filterBy, GetCount, orderBy and an output totalCount. It must declare all of
                    ' these.
                    cmd.CommandText = CommandText
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Connection = conn

                    ' A command cloned from SqlCommand already carries Parameters; they are added
                    ' once, from Parameters.
                    cmd.Parameters.Clear()
                    If Not Parameters Is Nothing Then

                        Dim collection As SqlClient.SqlParameterCollection = Parameters
                        Dim i As Integer = 0
                        ' Each parameter is copied rather than reused, because a SqlParameter can
                        ' belong to only one SqlParameterCollection. The originals still belong to
                        ' the caller's collection.
                        For i = 0 To collection.Count - 1
                            cmd.Parameters.Add(CloneSqlParameter(collection(i)))

                        Next
                    End If

                    ' add extra parameter required to generate sql for those huge table
                    Dim readFromParam As New SqlParameter("readFrom", SqlDbType.Int, 4, 1)
                    readFromParam.Value = readFrom
                    cmd.Parameters.Add(readFromParam)

                    Dim readToParam As New SqlParameter("readTo", SqlDbType.Int, 4, 1)
                    readToParam.Value = readTo
                    cmd.Parameters.Add(readToParam)

                    Dim filterByParam As New SqlParameter("filterBy", SqlDbType.VarChar, 500, 1)
                    ' Since the setters reject Nothing, FilterBy and SortedBy always supply a
                    ' string here, possibly empty.
                    filterByParam.Value = FilterBy
                    cmd.Parameters.Add(filterByParam)

                    Dim isCount As New SqlParameter("GetCount", SqlDbType.Bit, 1, 1)
                    isCount.Value = needGetCount
                    cmd.Parameters.Add(isCount)

                    Dim orderByParam As New SqlParameter("orderBy", SqlDbType.VarChar, 50, 1)
                    orderByParam.Value = SortedBy
                    cmd.Parameters.Add(orderByParam)

                    ' Should add output parameter for Total Count.
                    Dim totalCountParam As New SqlParameter("totalCount", SqlDbType.Int, 4)
                    ' The procedure sets this output value. It is read back after Fill only when
                    ' needGetCount is True.
                    totalCountParam.Direction = ParameterDirection.Output
                    totalCountParam.Value = 0
                    cmd.Parameters.Add(totalCountParam)
                End If
            Case CommandType.TableDirect
                ' TableDirect is rejected before any connection is opened.
                Throw New Exception("Table Direct is not supported")

        End Select

        Dim adapter As SqlDataAdapter
        Dim ds As DataSet

        Try
            adapter = New SqlDataAdapter(cmd)

            ds = New DataSet

            ' Opening explicitly means Fill leaves the connection open. The stored procedure
            ' count, or the separate count query, can then run before it is closed.
            conn.Open()

            ' The elapsed time of Fill is recorded into TimeChecker's shared result list and
            ' running total.
            Dim tchecker As New TimeChecker
            tchecker.start("Fill ")
            adapter.Fill(ds, "result")
            tchecker.stop()

            If needGetCount Then

                Select Case CommandType
                    Case CommandType.StoredProcedure
                        ' Output parameters are only filled once the procedure's results have been
                        ' fully read, which Fill has done at this point.
                        totalCount = cmd.Parameters("totalCount").Value
                    Case CommandType.TableDirect
                        Throw New Exception("Not Yet Implement")
                    Case CommandType.Text
                        ' For text queries the count comes from a separate COUNT(*) query over the
                        ' same CTE and filter, run on its own cloned connection.
                        totalCount = getTotalCount()
                End Select

            End If
            conn.Close()
        Catch ex As SqlException
            Throw ex
        Finally
            ' The Finally block closes the connection on errors too. Calling Close on an already
            ' closed connection does nothing.
            conn.Close()
            conn = Nothing
            cmd = Nothing
        End Try

        adapter = Nothing

        ' The page is returned as the table Fill created under the name "result". With a Text
        ' command it holds only the _selectedFields columns.
        Return ds.Tables("result")
    End Function

    ''' <summary>
    ''' clone sql parameter
    ''' 
    ''' 
    ''' return a <b> new SqlParameter </b> object which same(deep clone) as Source parameter.
    ''' 
    ''' if source parameter is nothing, return nothing
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CloneSqlParameter(ByVal source As SqlClient.SqlParameter) As SqlClient.SqlParameter
        ' This copies each public setting one at a time into a fresh parameter, so the copy can be
        ' added to another command's collection.
        If source Is Nothing Then
            Return Nothing
        End If

        Dim target As New SqlClient.SqlParameter
        target.CompareInfo = source.CompareInfo
        target.DbType = source.DbType
        target.Direction = source.Direction
        target.IsNullable = source.IsNullable
        target.LocaleId = source.LocaleId
        target.Offset = source.Offset
        target.ParameterName = source.ParameterName
        target.Precision = source.Precision
        target.Scale = source.Scale
        target.Size = source.Size
        target.SourceColumn = source.SourceColumn
        target.SourceColumnNullMapping = source.SourceColumnNullMapping
        target.SourceVersion = source.SourceVersion
        target.SqlDbType = source.SqlDbType
        ' SqlValue is assigned before Value, so the final value comes from source.Value.
        target.SqlValue = source.SqlValue
        target.UdtTypeName = source.UdtTypeName
        target.Value = source.Value
        target.XmlSchemaCollectionDatabase = source.XmlSchemaCollectionDatabase
        target.XmlSchemaCollectionName = source.XmlSchemaCollectionName
        target.XmlSchemaCollectionOwningSchema = source.XmlSchemaCollectionOwningSchema

        Return target
    End Function

    ''' <summary>
    ''' get Total Count
    ''' 
    ''' 
    ''' return <b> total number of required page </b> 
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getTotalCount() As Integer
        ' The whole count, including opening the connection, is timed under the label
        ' "getTotalCount:".
        Dim timeChecker As TimeChecker = New TimeChecker()

        timeChecker.start("getTotalCount:")

        Dim resultTotalCount As Integer = 0
        Select Case CommandType
            Case CommandType.StoredProcedure
                ' Only text commands are counted here. getPage reads stored procedure counts from
                ' the totalCount output parameter instead.
                Throw New Exception("No Yet Implement")
            Case CommandType.TableDirect
                Throw New Exception("No Yet Implement")
            Case CommandType.Text
                If String.IsNullOrEmpty(ModifiedSQL) Then
                    Throw New Exception("ModifiedSQL Empty")
                End If

                ' This reads _conn.ConnectionString through the property getter, so a connection
                ' object must already be set.
                If String.IsNullOrEmpty(ConnectionString) Then
                    Throw New Exception("ConnectionString Empty")
                End If

                Dim conn As SqlConnection
                ' A clone keeps the login even when the shared connection is open (an open
                ' connection's ConnectionString leaves out the password).
                conn = CType(getConnection(), ICloneable).Clone()
                ' The clone is a separate connection, so the count runs independently of getPage's
                ' open connection and is closed here on its own.
                conn.Open()

                Dim Template As String
                Dim filterCondition As String = ""
                If Not String.IsNullOrEmpty(_filterBy) Then
                    filterCondition = " WHERE " & _filterBy
                End If

                ' The CTE body and filter match those used in getPagingSql, so the count equals
                ' the number of rows that get numbered across all pages.
                Template = "With TmpTable as ( {0} )" & _
                           "SELECT Count(*) from tmpTABLE {1}"

                ' This needs extractSQL to have run; _modifiedSQL is filled in the same pass.
                If String.IsNullOrEmpty(mSortExpression) Then
                    Throw New ArgumentException("No Sort Expression")
                End If

                Dim sqlstmt As String = String.Format(Template, _modifiedSQL, filterCondition)

                Dim totalCntCmd As SqlClient.SqlCommand
                totalCntCmd = New SqlCommand(sqlstmt, conn)

                ' ExecuteScalar returns an Object, which is converted to Integer by late-bound
                ' conversion.
                resultTotalCount = totalCntCmd.ExecuteScalar()

                conn.Close()

        End Select
        timeChecker.stop()

        Return resultTotalCount
    End Function


End Class

''' <summary>
''' Time Checker class
''' 
''' 
''' This class is used to check each part of critical code section, and check its use of time.
''' 
''' PS. It is Static class which can used by any object(only one reference)
''' </summary>
''' <remarks></remarks>
Public Class TimeChecker
    ''' <summary>
    ''' Start and stop times are per instance, so each instance times one section at a time. A
    ''' second start overwrites the first.
    ''' </summary>
    Private startTime As DateTime
    Private stopTime As DateTime

    Private resultName As String
    ''' <summary>
    ''' The total and the result list are Shared. They gather timings from every instance, including
    ''' those made by every SqlPaging call, until clearResults resets them.
    ''' </summary>
    Private Shared _totalTime As Double
    Public Shared resultList As New ArrayList()

    ''' <summary>
    ''' 
    ''' 
    ''' start time checker
    ''' 
    ''' </summary>
    ''' <param name="position"></param>
    ''' <remarks></remarks>
    Public Sub start(ByVal position As String)
        resultName = position
        ' Now() gives local clock time, so each interval is measured by clock difference.
        startTime = Now()
    End Sub

    ''' <summary>
    ''' 
    ''' 
    ''' stop time checker
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [stop]()
        stopTime = Now()
        ' If stop runs without a prior start, startTime is DateTime's default value and the
        ' interval covers the whole span since it.
        Dim tts As TimeSpan = stopTime.Subtract(startTime)
        Dim total As Double = tts.TotalMilliseconds
        ' The label is joined without a separator. "Fill " gives "Fill finished by: 12.5", and
        ' "getTotalCount:" gives "getTotalCount:finished by: ...".
        resultList.Add(resultName & "finished by: " & total.ToString())
        _totalTime = _totalTime + total
    End Sub

    ''' <summary>
    ''' 
    ''' 
    ''' write all result stored in result collection to array of string.
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function writeAllResult() As String()
        ' The total line is added to the shared list itself. Each call therefore adds one more
        ' total line, which later calls also return.
        resultList.Add("Total Time spend: " & _totalTime)

        ' The entries are copied into a fresh string array in insertion order.
        Dim result(resultList.Count - 1) As String
        Dim i As Integer
        For i = 0 To resultList.Count - 1
            result(i) = resultList(i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 
    ''' 
    ''' write all result to response of web page...
    ''' 
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub writeAllResult(ByRef response As System.Web.HttpResponse)
        ' As in the other overload, the total line is appended permanently to the shared list
        ' before writing.
        resultList.Add("Total Time spend: " & _totalTime)
        Dim i As Integer
        For i = 0 To resultList.Count - 1
            ' Each entry is written as raw text followed by an HTML line break, with no encoding.
            response.Write(resultList(i) & "<br>")
        Next
    End Sub

    ''' <summary>
    ''' TotalTime Function
    ''' 
    ''' 
    ''' return total time spent on paging from first time used.
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TotalTime() As Double
        ' This instance method returns the Shared total, the same for every instance.
        Return _totalTime
    End Function

    ''' <summary>
    ''' 
    ''' 
    ''' clear all result 
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function clearResults() As Boolean
        Try
            ' The total and the entries are reset together, so later totals count only timings
            ' taken after this call.
            _totalTime = 0.0
            resultList.Clear()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
