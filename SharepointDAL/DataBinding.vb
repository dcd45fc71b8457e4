''' <summary>
''' Names three binding modes; NoDataBinding is the zero default.
''' </summary>
Public Enum DataBinding
    WindowsDataBinding = 2
    SharepointDALDataBinding = 1
    NoDataBinding = 0
End Enum
