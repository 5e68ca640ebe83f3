Partial Public Class Ribbon1

    ''' <summary>
    ''' Re-runs ThisAddIn's own subscription check, which reads the stored end date and sets
    ''' subscriptionActive from it.
    ''' </summary>
    Private Sub CheckSubscriptionFile()
        Globals.ThisAddIn.IsSubscriptionActive()
    End Sub
End Class
