''' <summary>
''' Refinancing options; the nullable date and tenor stay Nothing when no value is given.
''' </summary>
Class Refinancing
    Property TargetDate As Date?
    Property CashSweepRequired As Boolean
    Property NotionalTenor As Integer?
    Property ReplacementBasis As Boolean
End Class
