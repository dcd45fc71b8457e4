' The SharePoint stand-in: list items and item collections. An item keeps its own copy of the
' values until Update writes them to the store.

Public Class SPListItem
    Private mList As SPList
    Private mRow As ItemRow
    Private mValues As Dictionary(Of String, Object)
    Private mFolder As String
    Private mFolderItemPath As String

    ''' <summary>An item read from the store.</summary>
    Friend Sub New(ByVal list As SPList, ByVal row As ItemRow)
        mList = list
        mRow = row
        mValues = New Dictionary(Of String, Object)(row.Values, StringComparer.OrdinalIgnoreCase)
        mFolder = row.Folder
    End Sub
    ''' <summary>A new, unsaved item (ID 0) in folder; folderItemPath is set for a new folder.</summary>
    Friend Sub New(ByVal list As SPList, ByVal folder As String, ByVal folderItemPath As String)
        mList = list
        mValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        mFolder = folder
        mFolderItemPath = folderItemPath
    End Sub

    Private Function FieldOf(ByVal field As SPField, ByVal name As Object) As SPField
        If field Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range: " & name.ToString())
        Return field
    End Function
    ''' <summary>A value by internal name, else by display title.</summary>
    Default Public Property Item(ByVal fieldName As String) As Object
        Get
            Dim field As SPField = FieldOf(mList.Fields.Find(fieldName), fieldName)
            Dim stored As Object = Nothing
            mValues.TryGetValue(field.InternalName, stored)
            Return field.ToValue(stored)
        End Get
        Set(ByVal value As Object)
            Dim field As SPField = FieldOf(mList.Fields.Find(fieldName), fieldName)
            mValues(field.InternalName) = field.ToStored(value)
        End Set
    End Property
    Default Public Property Item(ByVal fieldId As Guid) As Object
        Get
            Return Item(FieldOf(mList.Fields.Find(fieldId), fieldId).InternalName)
        End Get
        Set(ByVal value As Object)
            Item(FieldOf(mList.Fields.Find(fieldId), fieldId).InternalName) = value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return If(mRow Is Nothing, 0, mRow.ID)
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return If(mRow Is Nothing, Nothing, mRow.Name)
        End Get
    End Property
    Public ReadOnly Property Url() As String
        Get
            Return mList.RootUrl & "/" & mRow.Path()
        End Get
    End Property
    Public ReadOnly Property ParentList() As SPList
        Get
            Return mList
        End Get
    End Property
    Public ReadOnly Property Fields() As SPFieldCollection
        Get
            Return mList.Fields
        End Get
    End Property
    ''' <summary>The document of an item of a document library; Nothing for a list item.</summary>
    Public ReadOnly Property File() As SPFile
        Get
            If mList.BaseType <> SPBaseType.DocumentLibrary OrElse mRow Is Nothing Then Return Nothing
            Return New SPFile(mList, mRow)
        End Get
    End Property
    Public ReadOnly Property Folder() As SPFolder
        Get
            Return New SPFolder(mList, mFolderItemPath, Nothing)
        End Get
    End Property

    Public Sub Update()
        If mFolderItemPath IsNot Nothing Then
            mList.AddFolder(mFolderItemPath)
            Return
        End If
        If mRow Is Nothing Then mRow = New ItemRow With {.Folder = mFolder}
        mRow.Values = New Dictionary(Of String, Object)(mValues, StringComparer.OrdinalIgnoreCase)
        mList.Save(mRow)
        mValues = New Dictionary(Of String, Object)(mRow.Values, StringComparer.OrdinalIgnoreCase)
    End Sub
    Public Sub Delete()
        mList.Rows.Remove(mRow)
    End Sub

    ''' <summary>Copies this document, with its values, to a URL in any document library of the site.</summary>
    Public Sub CopyTo(ByVal strDestinationUrl As String)
        Dim target As SPList = Nothing, path As String = ""
        mList.ParentWeb.Locate(strDestinationUrl, target, path)
        If target Is Nothing OrElse target.BaseType <> SPBaseType.DocumentLibrary Then Throw New SPException("No document library holds " & strDestinationUrl)
        If path.EndsWith("/") OrElse strDestinationUrl.EndsWith("/") Then path = (path.TrimEnd("/"c) & "/" & mRow.Name).TrimStart("/"c)
        SPFileCollection.StoreDocument(target, path, mRow.Content, True, mRow.Values)
    End Sub

    Public ReadOnly Property HasUniqueRoleAssignments() As Boolean
        Get
            Return mRow IsNot Nothing AndAlso mRow.Roles IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property RoleAssignments() As SPRoleAssignmentCollection
        Get
            If HasUniqueRoleAssignments Then Return mRow.Roles
            Return mList.ParentWeb.RoleAssignments
        End Get
    End Property
    ''' <summary>Gives the item its own role assignments, a copy of the web's when copyRoleAssignments is True.</summary>
    Public Sub BreakRoleInheritance(ByVal copyRoleAssignments As Boolean)
        mRow.Roles = If(copyRoleAssignments, New SPRoleAssignmentCollection(mList.ParentWeb.RoleAssignments), New SPRoleAssignmentCollection)
    End Sub
End Class

Public Class SPListItemCollectionPosition
    Friend ReadOnly Start As Integer
    Friend Sub New(ByVal start As Integer)
        Me.Start = start
    End Sub
End Class

Public Class SPListItemCollection
    Implements IEnumerable
    Private mList As SPList
    Private mItems As List(Of SPListItem)
    Private mPosition As SPListItemCollectionPosition

    Friend Sub New(ByVal list As SPList, ByVal items As List(Of SPListItem), ByVal position As SPListItemCollectionPosition)
        mList = list
        mItems = items
        mPosition = position
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mItems.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As SPListItem
        Get
            Return mItems(index)
        End Get
    End Property
    ''' <summary>Where the next page starts; Nothing after the last page.</summary>
    Public ReadOnly Property ListItemCollectionPosition() As SPListItemCollectionPosition
        Get
            Return mPosition
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mItems.GetEnumerator()
    End Function

    ''' <summary>Appends a new unsaved item in the root folder.</summary>
    Public Function Add() As SPListItem
        Return Add("", SPFileSystemObjectType.File)
    End Function
    ''' <summary>
    ''' Appends a new unsaved item in the folder with that server-relative URL ("" is the root).
    ''' For a Folder, leafName is the new folder's path below that folder.
    ''' </summary>
    Public Function Add(ByVal folderUrl As String, ByVal underlyingObjectType As SPFileSystemObjectType, Optional ByVal leafName As String = Nothing) As SPListItem
        Dim target As SPList = Nothing, folder As String = ""
        If folderUrl <> "" Then mList.ParentWeb.Locate(folderUrl, target, folder)
        Dim newItem As SPListItem
        If underlyingObjectType = SPFileSystemObjectType.Folder Then
            newItem = New SPListItem(mList, folder, (folder & "/" & leafName).Trim("/"c))
        Else
            newItem = New SPListItem(mList, folder, Nothing)
        End If
        mItems.Add(newItem)
        Return newItem
    End Function

    Public Function GetItemById(ByVal id As Integer) As SPListItem
        Return mList.GetItemById(id)
    End Function
    ''' <summary>Deletes the item at index from the list and from this collection.</summary>
    Public Sub Delete(ByVal iIndex As Integer)
        mItems(iIndex).Delete()
        mItems.RemoveAt(iIndex)
    End Sub
End Class
