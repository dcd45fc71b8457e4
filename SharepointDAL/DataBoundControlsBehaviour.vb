''' <summary>
''' Enumerates three data-binding behaviours, with explicit values 0, 1 and 2.
''' </summary>
Public Enum DataBoundControlsBehaviour
    NoDataBinding = 0
    BasicDALDataBinding = 1
    WindowsFormsDataBinding = 2
End Enum
