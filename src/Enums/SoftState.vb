' Program run states with fixed codes 0 to 4, ready through stopped.
Namespace Enums
''' <summary>
''' 程序当前状态
''' </summary>
Public Enum SoftState
    IsReady = 0
    IsStart = 1
    IsRun = 2
    IsComplete = 3
    IsStop = 4
End Enum
End Namespace
