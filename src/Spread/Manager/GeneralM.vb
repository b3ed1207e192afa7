Imports System.Data
Imports Spread.Data

Namespace Manager

Public Class GeneralM

    ''' <summary>
    ''' Takes no filter and returns GeneralDB.dsGetCountry's DataSet unchanged.
    ''' </summary>
    Public Shared Function dsGetCountry() As DataSet

        Return Spread.Data.GeneralDB.dsGetCountry()

    End Function

End Class

End Namespace
