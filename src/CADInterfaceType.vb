''' <summary>
''' The kinds of CAD interface file that EDI creates and selects items for.
''' </summary>
Public Enum CADInterfaceType
    EDIPrelimFabricator = 1
    EDIPrelimSupplier = 2
End Enum
