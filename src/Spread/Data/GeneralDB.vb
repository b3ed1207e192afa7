' Loads the country list by passing the procedure name to a data adapter with the default
' CommandType.Text; Fill opens and closes the connection, and any error reaches the caller.
Option Explicit On 

Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient


Namespace Data
Public Class GeneralDB

    Public Shared Function dsGetCountry() As DataSet
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim sqlDataAdapter As New SqlDataAdapter("NewsLetterSystem_GeneralDB_GetCountry", sqlConnection1)
        Dim dsCountry As New DataSet
        sqlDataAdapter.Fill(dsCountry)
        Return dsCountry
    End Function

End Class
End Namespace
