''' <summary>
''' None plus five time units, from Seconds through Months.
''' </summary>
Public Enum DelayUnit
    None
    Seconds
    Minutes
    Hours
    Days
    Months
End Enum
