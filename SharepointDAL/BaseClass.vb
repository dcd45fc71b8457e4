''' <summary>
''' Write is 0, so an unset BindingBehaviour field means Write.
''' </summary>
Public Enum BindingBehaviour
    ReadWrite = -1
    Write = 0
    ReadWriteAddNew = 2
    WriteAddNew = 3
End Enum
Public Class BaseClass
    Private mErrorMessage As String = ""
    Private mErrorCode As Integer = 0
    Private mException As Exception
    Public ReadOnly Property Exception() As Exception
        Get
            Return mException
        End Get
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return mErrorMessage
        End Get
    End Property
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return mErrorCode
        End Get
    End Property
    Friend Sub ResetError()
        mErrorCode = 0
        mErrorMessage = ""
        mException = Nothing
    End Sub
    ''' <summary>
    ''' Keeps only the latest error. Example: context "Field.LoadLookupValues", message "Bad" and
    ''' exception text "Oops" give "Field.LoadLookupValues. Bad. Exception: Oops"; with no
    ''' exception the text ends at "Bad. Exception: ".
    ''' </summary>
    Friend Sub SetError(ByVal Exception As System.Exception, ByVal ErrorCode As Integer, _
        ByVal Context As String, ByVal ErrorMessage As String)
        If (Trim(Context) = "") Then Context = "No Context"
        mErrorCode = ErrorCode
        mErrorMessage = Context & ". " & ErrorMessage & ". Exception: " & Exception?.Message
        mException = Exception
    End Sub
End Class
