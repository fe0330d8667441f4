''' <summary>
''' Holds a public enum whose three members have explicitly set, non-consecutive values: 5, 7 and
''' 12.
''' </summary>
Module DllModule1
    Public Enum sampleEnum
        value1 = 5
        value2 = 7
        value3 = 12
    End Enum
End Module
