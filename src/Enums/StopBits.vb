' Stop-bit settings numbered 0 to 3, with OnePointFive last.
Namespace Enums
Public Enum StopBits
    None
    One
    Two
    OnePointFive
End Enum
End Namespace
