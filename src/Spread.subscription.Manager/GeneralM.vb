Imports Spread.Data
Imports System.Net.Mail
Imports Spread
Public Class GeneralM
    ''' <summary>
    ''' Passes straight through to GeneralDB.dsGetCountry, which UserM.strGetCountry also calls
    ''' directly.
    ''' </summary>
    Public Shared Function dsGetCountry() As DataSet

        Return GeneralDB.dsGetCountry()

    End Function

End Class
