Imports System.Web.UI
Imports System.ComponentModel
Imports System.Data

Imports Microsoft.SharePoint
#Region " Fields "
''' <summary>
''' The fields of one list. FieldPrimaryKey is the index of the primary key field, or -1 when none
''' was added as one.
''' </summary>
Public Class Fields : Inherits ArrayListBase(Of Field)
    ''' <summary>
    ''' Indicates the internal reference in Field Collection to the field that represents the Primary key of the <see cref="List" />
    ''' </summary>
    Friend FieldPrimaryKey As Integer = -1
    ''' <summary>
    ''' Copied into _List of every field created by the Add overloads here.
    ''' </summary>
    Friend List As SharepointDAL.List
    ''' <summary>
    ''' Creates a new Field with the properties provided as params
    ''' </summary>
    ''' <param name="Title"><see cref="Field.Title" /></param>
    ''' <param name="InternalName"><see cref="Field.InternalName" /></param>
    ''' <param name="SPFieldType"><see cref="Field.Type" /></param>
    ''' <returns>The newly created Field in the collection.</returns>
    Public Overloads Function Add(ByVal Title As String, ByVal InternalName As String, ByVal SPFieldType As SPFieldType) As Integer
        Dim oField As Field = New Field(Title, InternalName, SPFieldType)
        oField._List = Me.List
        Return Add(oField)
    End Function
    ''' <summary>
    ''' Creates a new Field with the properties provided as params
    ''' </summary>
    ''' <param name="Title"><see cref="Field.Title" /></param>
    ''' <param name="InternalName"><see cref="Field.InternalName" /></param>
    ''' <param name="SPFieldType"><see cref="Field.Type" /></param>
    ''' <param name="PrimaryKey"><see cref="Field.PrimaryKey" /></param>
    ''' <returns>The newly created Field in the collection.</returns>
    Public Overloads Function Add(ByVal Title As String, ByVal InternalName As String, ByVal SPFieldType As SPFieldType, ByVal PrimaryKey As Boolean) As Integer
        Dim oField As Field = New Field(Title, InternalName, SPFieldType, PrimaryKey)
        oField._List = Me.List
        Add = Add(oField)            ' Add the Field to the collection.
        ' The index is taken as Count - 1, so this relies on the new field going at the end. A
        ' later primary key replaces an earlier one.
        If PrimaryKey = True Then
            ' Keep the reference to the PrimaryKey field in the private variable FieldPrimaryKey
            FieldPrimaryKey = Me.Count - 1
        End If
    End Function
    ''' <summary>
    ''' Creates a new Field with the properties provided as params
    ''' </summary>
    ''' <param name="InternalName"><see cref="Field.InternalName" /></param>
    ''' <param name="Type"><see cref="Field.Type" /></param>
    ''' <param name="PrimaryKey"><see cref="Field.PrimaryKey" /></param>
    ''' <returns>The newly created Field in the collection.</returns>
    Public Overloads Function Add(ByVal InternalName As String, ByVal Type As SPFieldType, ByVal PrimaryKey As Boolean) As Integer
        Dim oField As Field = New Field(InternalName, Type, PrimaryKey)
        oField._List = Me.List
        Add = Add(oField)            ' Add the Field to the collection.
        ' Same rule as the overload above: the last primary key added wins.
        If PrimaryKey = True Then
            ' Keep the reference to the PrimaryKey field in the private variable FieldPrimaryKey
            FieldPrimaryKey = Me.Count - 1
        End If
    End Function

    ''' <summary>
    ''' Function overloading.
    ''' </summary>
    ''' <param name="Index">Index of the field in the collection.</param>
    ''' <returns>The matching field if exists, nothing_reference if doesen't exist.</returns>
    Public Default Overloads ReadOnly Property Item(ByVal Index As Integer) As Field
        Get
            Return MyBase.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Function overloading.
    ''' </summary>
    ''' <param name="InternalName"><see cref="Field.InternalName" />Field Internal Name in the Field Collection.</param>
    ''' <returns>The matching field if exists, nothing_reference if doesen't exist.</returns>
    Public Default Overloads ReadOnly Property Item(ByVal InternalName As String) As Field
        '--MSDN:   Property values are not sorted by internal name  and,  therefore,  cannot be retrieved by using a binary search algorithm.
        '--The elements of the propertycollection are retrieved in sequence ,so  the  retrieval  time is directly proportional to the index of the element. For example,item(4) is retrieved four times faster than item(16).
        Get
            ' Linear scan in insertion order. The first field with a matching InternalName wins,
            ' and Nothing is returned when none matches.
            Dim iEnumerator As IEnumerator
            iEnumerator = Me.GetEnumerator
            Do While iEnumerator.MoveNext
                If DirectCast(iEnumerator.Current, Field).InternalName = InternalName Then
                    Return iEnumerator.Current
                End If
            Loop
            Return Nothing
        End Get
    End Property
End Class
#End Region

#Region " SPListBase "
''' <summary>
''' Plain list description data with no behaviour of its own.
''' </summary>
Public Class SPListBase
    Public Title As String
    Public Description As String
    Public BaseType As SPBaseType
    Public SPListID As New Guid
End Class
#End Region
