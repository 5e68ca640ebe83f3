''' <summary>
''' Defaults to a minimum sample size of 5 and a minimum percent change of 10.
''' </summary>
Class ComponentHoursRefreshOptions
    Public Property MinSampleSize As Integer = 5
    Public Property MinPercentChange As Decimal = 10D
End Class
