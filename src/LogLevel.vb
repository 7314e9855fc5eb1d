''' <summary>
''' Ranks log messages by level, from BaseLevelLog at -1 up to HighLevelLog at 2.
''' </summary>
Public Enum LogLevel
    BaseLevelLog = -1
    LowLevelLog = 0
    MediumLevelLog = 1
    HighLevelLog = 2
End Enum
