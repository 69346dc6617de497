''' <summary>
''' Says whether the loan is used and names, as text, the tranche that repays it.
''' </summary>
Class EquityBridgeLoan
    Property Used As Boolean
    Property RepayFromTranche As String
End Class
