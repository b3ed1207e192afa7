Imports Spread.Data
Imports System.Net.Mail
Imports Spread
Imports System
Public Class UserM
    ''' <summary>
    ''' Option number for the double opt-in flag; intGetOption reads the double_opt_in column only
    ''' when it is asked for this option.
    ''' </summary>
    Const intDoubleOpt As Integer = 1

    Public Shared Function dsGetUser(ByVal intUserID As Integer) As DataSet

        Return UserDB.dsGetUser(intUserID)


    End Function

    Public Shared Function dtGetOption(ByVal intUserID As Integer) As DataTable
        Return UserDB.dtGetOption(intUserID)
    End Function

    ''' <summary>
    ''' For intDoubleOpt, returns double_opt_in from the last option row. When there are no rows, an
    ''' option record is created and 0 is returned, so that later calls will find a row.
    ''' </summary>
    Public Shared Function intGetOption(ByVal intUserID As Integer, ByVal intoption As Integer) As Integer
        Dim dr As DataRow
        Dim dt As DataTable = dtGetOption(intUserID)
        Dim intOptionValue As Integer
        If intoption = intDoubleOpt Then
            For Each dr In dt.Rows
                intOptionValue = CType(dr.Item("double_opt_in"), Integer)
            Next
        End If

        If dr Is Nothing Then
            addOptionRecord(intUserID)
            Return 0
        Else
            Return intOptionValue
        End If

    End Function
    Public Shared Sub addOptionRecord(ByVal intUserID As Integer)
        UserDB.addOptionRecord(intUserID)
    End Sub
    ''' <summary>
    ''' Sets a primary key on country_id so that DataRowCollection.Find can look up the ID, and
    ''' returns an empty string when no country matches. The country list is fetched from GeneralDB
    ''' again on every call.
    ''' </summary>
    Public Shared Function strGetCountry(ByVal countryID As Integer) As String

        Dim dt As DataTable
        dt = GeneralDB.dsGetCountry.Tables(0)

        Dim PrimaryKeyColumns(0) As DataColumn
        PrimaryKeyColumns(0) = dt.Columns("country_id")
        dt.PrimaryKey = PrimaryKeyColumns
        Dim Rows As DataRowCollection = dt.Rows
        Dim row As DataRow = Rows.Find(New Object() {countryID})

        If row Is Nothing Then
            Return ""
        Else
            Return row("country")
        End If
    End Function

End Class
