Namespace Helpers
    ''' <summary>
    ''' The system objects whose user fields a CAD interface can map.
    ''' </summary>
    Public Enum SystemObjectEnum
        ContractMark = 1
        ContractMarkItem = 2
        ContractPrelimMark = 3
        ItemListing = 4
    End Enum

    ''' <summary>
    ''' The user-field type codes, as BaseBusinessObject.GetUserFieldData writes them.
    ''' </summary>
    Public Enum DataTypeEnum
        [String] = 1
        Numeric = 2
        [Date] = 3
        [Boolean] = 4
    End Enum
End Namespace
