' Connection status where Connect is 1 and UnConnect follows as 2.
Namespace Enums
Public Enum ConnectState
    Connect = 1
    UnConnect
End Enum
End Namespace
