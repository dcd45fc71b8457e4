Imports System.Web.UI.WebControls

Imports System.Web
Imports System.Web.UI
''' <summary>
''' Serializable, but Control is held as Object, so serializing fails when the referenced control is
''' not serializable.
''' </summary>
<Serializable()> _
Public Class BoundControl
    Public Property QueryValue() As Object
        Get
            Return _QueryValue
        End Get
        Set(ByVal Value As Object)
            _QueryValue = Value
        End Set
    End Property
    Private _QueryValue As Object
    Public Property PropertyName() As String
        Get
            Return _PropertyName
        End Get
        Set(ByVal Value As String)
            _PropertyName = Value
        End Set
    End Property
    Private _PropertyName As String
    Public Property Control() As Object
        Get
            Return _Control
        End Get
        Set(ByVal Value As Object)
            _Control = Value
        End Set
    End Property
    Private _Control As Object
    Public Property BindingBehaviour() As BindingBehaviour
        Get
            Return _BindingBehaviour
        End Get
        Set(ByVal Value As BindingBehaviour)
            _BindingBehaviour = Value
        End Set
    End Property
    ''' <summary>
    ''' Left unset, this is 0, which is BindingBehaviour.Write.
    ''' </summary>
    Private _BindingBehaviour As BindingBehaviour
End Class

''' <summary>
'''   <para>This class represents a collection of controls that will be binding to fields in the list.</para>
''' </summary>
''' <remarks>
''' Use this class to bind a control to a List Field. With this class you could adds Bindings to your
''' controls like a DesignTime Binding but in this Class the Fields are selected dynamically. Once the
''' bindings is defined you can select the mode of the binding and let the SharepointDAL controll this
''' bindings implementing <see cref="_RecordSource_FieldValuesChanged(System.Object,SharepointDAL.FieldValuesChangeDetailArgs)" /> from
''' <see cref="SharepointDAL.List" /> <see langword="Event" /> <c>_RecordSource_FieldValuesChanged</c>.
''' </remarks>
<Serializable()> _
Public Class BoundControls : Inherits CollectionBase
    ''' <param name="Control">The control to bind the field.</param>
    Public Function Add(ByVal Control As Object, ByVal PropertyName As String) As Boolean
        ' The default mode is ReadWriteAddNew.
        Return Me.Add(Control, PropertyName, BindingBehaviour.ReadWriteAddNew)
    End Function
    ''' <param name="Control">The control to bind the field.</param>
    Public Function Add(ByVal Control As Object, ByVal PropertyName As String, ByVal BindingBehaviour As BindingBehaviour) As Boolean
        ' Any exception is swallowed and reported only as False. No error is recorded.
        Try
            Dim oBoundControl As New BoundControl
            oBoundControl.Control = Control
            oBoundControl.PropertyName = PropertyName
            oBoundControl.BindingBehaviour = BindingBehaviour
            MyBase.List.Add(oBoundControl)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
