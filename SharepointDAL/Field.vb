' Holds one list column: its metadata (ID, titles, SharePoint type, primary-key flag, maximum
' length), its current Value and CompleteValue, and the controls bound to it. For a lookup column,
' LoadLookupValues turns a SharePoint lookup value collection into typed LookupValue entries and
' also joins their texts into the read-only LookupValue string, so both views describe the same
' values after each load.
Imports System.Collections.Generic

Imports Microsoft.SharePoint

#Region " LookupValues "
Public Class LookupValue
    Public Property ItemID() As Int32
        Get
            Return mItemID
        End Get
        Set(ByVal Value As Int32)
            mItemID = Value
        End Set
    End Property
    Private mItemID As Int32
    Public Property ItemValue() As String
        Get
            Return mItemValue
        End Get
        Set(ByVal Value As String)
            mItemValue = Value
        End Set
    End Property
    Private mItemValue As String
End Class
''' <summary>
''' The list accepts any object, so Item converts the element at Index to LookupValue and fails
''' there if the element is of another type.
''' </summary>
Public Class LookupValues : Inherits ArrayList
    Public Function Item(ByVal Index As Integer) As LookupValue
        Return MyBase.Item(Index)
    End Function
End Class
#End Region

#Region " Field "
Public Class Field : Inherits BaseClass
    Public ID As System.Guid
    Public Title As String
    Public InternalName As String
    Public Type As SPFieldType
    Public TypeAsString As String
    ''' <summary>
    ''' Stays False unless a constructor that takes PrimaryKey sets it.
    ''' </summary>
    Public PrimaryKey As Boolean = False
    Public MaxLenght As Integer
    '--Values
    Private mValue As Object = Nothing
    Private mCompleteValue As Object = Nothing
    '--Lookup
    Private mLookupValues As New LookupValues
    ''' <summary>
    ''' Friend, so other code in this assembly can set the joined text directly as well as
    ''' LoadLookupValues.
    ''' </summary>
    Friend mLookupValue As String
    Private mChoiceValue As String
    '--Bindings
    Public BoundControls As New BoundControls
    Public ReadOnly Property ChoiceValue() As String
        Get
            Return mChoiceValue
        End Get
    End Property
    Public ReadOnly Property LookupValue() As String
        Get
            Return mLookupValue
        End Get
    End Property
    Public Property LookupValues() As LookupValues
        Set(ByVal Value As LookupValues)
            mLookupValues = Value
        End Set
        Get
            Return mLookupValues
        End Get
    End Property
    Public Property CompleteValue() As Object
        Get
            Return mCompleteValue
        End Get
        Set(ByVal Value)
            mCompleteValue = Value
        End Set
    End Property
    Public Property Value() As Object
        Get
            Return mValue
        End Get
        Set(ByVal Value)
            mValue = Value
        End Set
    End Property
    Public _SPField As SPField
    Public _List As List
    Public Sub New()

    End Sub
    Public Sub New(ByVal Title As String, ByVal InternalName As String, ByVal SPFieldType As SPFieldType)
        Me.InternalName = InternalName
        Me.Title = Title
        Me.Type = SPFieldType
    End Sub
    Public Sub New(ByVal Title As String, ByVal InternalName As String, ByVal SPFieldType As SPFieldType, ByVal PrimaryKey As Boolean)
        Me.InternalName = InternalName
        Me.Title = Title
        Me.Type = SPFieldType
        Me.PrimaryKey = PrimaryKey
    End Sub
    ''' <summary>
    ''' Sets Title to "" rather than leaving it Nothing.
    ''' </summary>
    Public Sub New(ByVal InternalName As String, ByVal SPFieldType As SPFieldType, ByVal PrimaryKey As Boolean)
        Me.InternalName = InternalName
        Me.Title = ""
        Me.Type = SPFieldType
        Me.PrimaryKey = PrimaryKey
    End Sub
    ''' <summary>
    ''' Both views are cleared first, so each call replaces earlier values instead of appending. For
    ''' "1;#Milano;#2;#Roma", LookupValues gets two entries (1, Milano) and (2, Roma), and
    ''' LookupValue becomes "Milano,Roma".
    ''' </summary>
    Friend Sub LoadLookupValues(ByVal SPFieldLookUpValueCollection As Microsoft.SharePoint.SPFieldLookupValueCollection)
        Me.LookupValues.Clear()
        Me.mLookupValue = ""
        For Each iSPFieldLookUpValue As SPFieldLookupValue In SPFieldLookUpValueCollection
            Dim oLookUpValue As New LookupValue
            ' A value whose text is Nothing throws at ToString before it is added. It is reported
            ' through SetError and left out of both views, and the loop goes on with the next
            ' value.
            Try
                With oLookUpValue
                    .ItemID = iSPFieldLookUpValue.LookupId
                    .ItemValue = iSPFieldLookUpValue.LookupValue
                    Me.mLookupValue &= .ItemValue.ToString & ","
                End With
                Me.LookupValues.Add(oLookUpValue)
            Catch ex As Exception
                Me.SetError(ex, Err.Number, "Field.LoadLookupValues", Err.Description)
            End Try
        Next
        Dim iLen As Integer
        ' For the example above, "Milano,Roma," has length 12, so Mid keeps the first 11
        ' characters.
        iLen = Len(mLookupValue)
        ' Drops the trailing comma, so a lone empty value gives "".
        If iLen > 0 Then
            mLookupValue = Mid(mLookupValue, 1, iLen - 1)
        End If
    End Sub
End Class
#End Region
