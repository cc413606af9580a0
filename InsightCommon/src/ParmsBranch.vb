Partial Public Structure Parms

    ''' <summary>
    ''' The branch a per-branch parameter belongs to, such as an EPOS ConnectionString row. Those
    ''' rows hold their branch ID in IntValue.
    ''' </summary>
    Public ReadOnly Property BranchID As Integer
        Get
            Return IntValue
        End Get
    End Property

    ''' <summary>
    ''' Parameter codes named in code.
    ''' </summary>
    Public Enum enumParameterType
        VATScheme = 28
    End Enum

End Structure
