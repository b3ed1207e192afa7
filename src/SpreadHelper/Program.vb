' The helper's start: one pass over the abuse and bounce mailboxes, then the last handled message
' IDs are saved for the next pass.
Module Program
    Sub Main()
        Dim helper As New SpreadHelperLogic()
        helper.Unsubscribe()
        helper.Undelivered()
        helper.deleteAbuseMsg()
        helper.deleteUndeliveryMsg()
        My.Settings.Save()
    End Sub
End Module
