' Declares the enumerations shared by the query, field and list code: filter and logic operators,
' sort direction, required and key flags, and list base types.
#Region " Filters "
''' <summary>
''' Member order matters: CAMLQuery uses each value as an index into its tag arrays.
''' </summary>
Public Enum ComparisionOperator
    [Equals]
    GreaterThan
    LessThan
    GreaterThanOrEqualTo
    LessThanOrEqualTo
    NotEqualTo
    IsNotNull
    IsNull
    BeginsWith
    Contains
    DateRangesOverlap
    None
End Enum
Public Enum LogicOperator
    None
    [AND]
    [OR]
End Enum
#End Region


Public Enum OrderBySequence
    Ascendig
    Descending
End Enum
Public Enum InterfaceModeEnum
    [Public]
    [Property]
    [Private]
End Enum
Public Enum Required
    [False]
    [True] = -1
    TrueNullable = 2
End Enum
Public Enum ForeingKey
    [False]
    [True] = -1
    TrueNullable = 2
End Enum
Public Enum SPBaseType
    DiscussionBoard = 3
    DocumentLibrary = 1
    GenericList = 0
    Issue = 5
    Survey = 4
    Unused = 2
    UnspecifiedBaseType = -1
End Enum
