Public Module OperandDefinitions

    ''' <summary>
    ''' How OperandCondition joins a child to the group evaluated so far.
    ''' </summary>
    Public Enum Operands
        O_AND
        O_OR
        O_END
    End Enum

End Module
