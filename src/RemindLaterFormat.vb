''' <summary>
''' Time units for a remind-later delay: minutes, hours or days.
''' </summary>
Public Enum RemindLaterFormat
    Minutes
    Hours
    Days
End Enum
