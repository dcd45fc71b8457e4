''' <summary>
''' Gives each field type name a fixed integer code, listed by name rather than by value. An unset
''' variable holds 0, which is Invalid. User and UserMulti both hold 20, so either name matches that
''' value.
''' </summary>
Public Enum SPFieldType As Integer
    AllDayEvent = 29
    Attachments = 19
    [Boolean] = 8
    Calculated = 17
    Choice = 6
    Computed = 12
    ContentTypeID = 25
    Counter = 5
    Currency = 10
    CrossProjectLink = 22
    DateTime = 4
    [Error] = 24
    File = 18
    GridChoice = 16
    Guid = 14
    [Integer] = 1
    Invalid = 0
    Lookup = 7
    MaxItems = 31
    ModStat = 23
    MultiChoice = 15
    Note = 3
    Number = 9
    PageSeparator = 26
    Recurrence = 21
    Text = 2
    ThreadIndex = 27
    Threading = 13
    URL = 11
    User = 20
    UserMulti = 20
    WorkFlowEventType = 30
    WorkFlowStatus = 28
End Enum
