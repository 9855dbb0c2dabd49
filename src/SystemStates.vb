Public Module SystemStates

    ''' <summary>
    ''' The colour a control reports in its status slot.
    ''' </summary>
    Public Enum COLORSTATES As UInteger
        NONE = 0
        SOLID_GREEN = 1
    End Enum

End Module
