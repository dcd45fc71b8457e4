' The SharePoint stand-in: enums and the exception of SharePoint Server's object model, as the
' project's code uses them. SPFieldType and SPBaseType carry the numbers of SharepointDAL's enums.

Public Enum SPFieldType
    Invalid = 0
    [Integer] = 1
    Text = 2
    Note = 3
    DateTime = 4
    Counter = 5
    Choice = 6
    Lookup = 7
    [Boolean] = 8
    Number = 9
    Currency = 10
    URL = 11
    Computed = 12
    Calculated = 17
    User = 20
End Enum

Public Enum SPBaseType
    UnspecifiedBaseType = -1
    GenericList = 0
    DocumentLibrary = 1
End Enum

Public Enum SPListTemplateType
    GenericList = 100
    DocumentLibrary = 101
End Enum

Public Enum SPFileSystemObjectType
    File = 0
    Folder = 1
End Enum

Public Enum SPRoleType
    None = 0
    Guest = 1
    Reader = 2
    Contributor = 3
    WebDesigner = 4
    Administrator = 5
    Editor = 6
End Enum

Public Class SPException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
