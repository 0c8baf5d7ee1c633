' Serial parity modes numbered 0 to 4 in declared order.
Namespace Enums
Public Enum Parity
    None
    Odd
    Even
    Mark
    Space
End Enum
End Namespace
