''' <summary>
''' Two option sets: a 360- or 365-day year basis, and repayment profile shapes.
''' </summary>
Friend Enum DayCountConvention
    Days360
    Days365
End Enum
Friend Enum RepaymentProfile
    Sculpted
    LevelDebtService
    Flat
End Enum
