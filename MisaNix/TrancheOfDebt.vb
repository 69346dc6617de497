' Describes one debt tranche as read from JSON. Json.NET builds it through the constructor marked
' JsonConstructor, matching each JSON member to the parameter with the same name regardless of
' case. The constructor then copies every parameter into the property of the same name.
Imports NetOffice.Tools
Imports Newtonsoft.Json

Class TrancheOfDebt

    ''' <summary>
    ''' Json constructor
    ''' </summary>
    <JsonConstructor>
    Sub New(name As String, waterfallOrder As Integer, pariPasuDrawdown As Integer?, currency As String, indexedLinkedFacility As Boolean, dayCountConvention As DayCountConvention, miniPermDebt As Boolean, refinancing As Refinancing, 'Tranche params
            repaymentProfile As RepaymentProfile,
            repaymentPeriod As Integer,
            partialHedge As Boolean,
            dSRA As DSRA,
            drawdownProfile As String)

        ' A JSON member that is absent arrives as the default of its parameter type: Nothing for
        ' strings, nullable and object types, and zero or False for the rest.
        Me.Name = name
        Me.WaterfallOrder = waterfallOrder
        Me.PariPasuDrawdown = pariPasuDrawdown
        Me.Currency = currency
        Me.IndexedLinkedFacility = indexedLinkedFacility
        Me.DayCountConvention = dayCountConvention
        Me.MiniPermDebt = miniPermDebt
        Me.Refinancing = refinancing
        Me.RepaymentProfile = repaymentProfile
        Me.RepaymentPeriod = repaymentPeriod
        Me.PartialHedge = partialHedge
        Me.DrawdownProfile = drawdownProfile
        Me.DSRA = dSRA
    End Sub
    Property Name As String
    Property WaterfallOrder As Integer
    Property PariPasuDrawdown As Integer? 'This is a % indicating the sizes of the tranches compared to those of the other tranches. 
    ''' <summary>
    ''' Not a constructor parameter, so it stays False unless Json.NET sets it through its setter
    ''' after construction.
    ''' </summary>
    Property CoverRatio As Boolean
    Property Currency As String
    Property IndexedLinkedFacility As Boolean
    Property DayCountConvention As DayCountConvention
    Property MiniPermDebt As Boolean
    Property Refinancing As Refinancing
    Property RepaymentProfile As RepaymentProfile
    Property RepaymentPeriod As Integer
    Property PartialHedge As Boolean
    Property DSRA As DSRA
    Property DrawdownProfile As String

End Class
