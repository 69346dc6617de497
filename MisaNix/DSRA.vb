''' <summary>
''' Holds one integer: the number of months of debt service.
''' </summary>
Class DSRA
    Property NumberOfMonthsOfDebtService As Integer
End Class
