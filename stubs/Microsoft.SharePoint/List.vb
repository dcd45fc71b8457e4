' The SharePoint stand-in: lists, their fields, folders and documents, kept in memory.
Imports System.Globalization

Public Class SPListCollection
    Friend mItems As New List(Of SPList)
    Private mWeb As SPWeb
    Friend Sub New(ByVal web As SPWeb)
        mWeb = web
    End Sub
    ''' <summary>The list with that title; throws when the web has none.</summary>
    Default Public ReadOnly Property Item(ByVal strListName As String) As SPList
        Get
            Dim list As SPList = mItems.Find(Function(l) l.Title.Equals(strListName, StringComparison.OrdinalIgnoreCase))
            If list Is Nothing Then Throw New ArgumentException("List '" & strListName & "' does not exist at site with URL '" & mWeb.Url & "'.")
            Return list
        End Get
    End Property
    Public Function Add(ByVal title As String, ByVal description As String, ByVal templateType As SPListTemplateType) As Guid
        ' The description argument is ignored, and any template other than DocumentLibrary gives a
        ' generic list in this stub; SharePoint stores the description on the new list and builds
        ' the list from the requested template type.
        Return AddList(title, If(templateType = SPListTemplateType.DocumentLibrary, SPBaseType.DocumentLibrary, SPBaseType.GenericList), False).ID
    End Function
    Friend Function AddList(ByVal title As String, ByVal baseType As SPBaseType, ByVal allowContentTypes As Boolean) As SPList
        If mItems.Exists(Function(l) l.Title.Equals(title, StringComparison.OrdinalIgnoreCase)) Then
            Throw New SPException("A list, survey, discussion board, or document library with the specified title already exists in this Web site: " & title)
        End If
        Dim list As New SPList(mWeb, title, baseType, allowContentTypes)
        mItems.Add(list)
        Return list
    End Function
End Class

''' <summary>One stored item: its values by internal name, folder, and a document's name and content.</summary>
Friend Class ItemRow
    Public ID As Integer
    Public Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Folder As String = ""
    Public Name As String
    Public Content() As Byte
    Public Roles As SPRoleAssignmentCollection
    ''' <summary>The path below the list's root folder: folder and name.</summary>
    Public Function Path() As String
        Return If(Folder = "", "", Folder & "/") & Name
    End Function
End Class

Public Class SPList
    Private mWeb As SPWeb
    Private mTitle As String
    Private mBaseType As SPBaseType
    Private mAllowContentTypes As Boolean
    Private mID As Guid = Guid.NewGuid()
    Private mFields As New SPFieldCollection(Me)
    Friend Rows As New List(Of ItemRow)
    Friend Folders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private mNextID As Integer = 1
    Public EnableFolderCreation As Boolean

    Friend Sub New(ByVal web As SPWeb, ByVal title As String, ByVal baseType As SPBaseType, ByVal allowContentTypes As Boolean)
        mWeb = web
        mTitle = title
        mBaseType = baseType
        mAllowContentTypes = allowContentTypes
        mFields.AddBase("ID", "ID", SPFieldType.Counter, "tp_ID")
        mFields.AddBase("Title", "Title", SPFieldType.Text, "nvarchar1").MaxLength = 255
        mFields.AddBase("Created", "Created", SPFieldType.DateTime, "tp_Created")
        mFields.AddBase("Modified", "Modified", SPFieldType.DateTime, "tp_Modified")
        If allowContentTypes Then mFields.AddBase("ContentType", "Content Type", SPFieldType.Computed, "tp_ContentType")
        mFields("Title").mReadOnly = False
    End Sub

    ''' <summary>
    ''' Title is read-only in this stub; in SharePoint the title of a list can be set and is saved
    ''' with Update.
    ''' </summary>
    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property
    Public ReadOnly Property ID() As Guid
        Get
            Return mID
        End Get
    End Property
    Public ReadOnly Property BaseType() As SPBaseType
        Get
            Return mBaseType
        End Get
    End Property
    Public ReadOnly Property AllowContentTypes() As Boolean
        Get
            Return mAllowContentTypes
        End Get
    End Property
    Public ReadOnly Property Fields() As SPFieldCollection
        Get
            Return mFields
        End Get
    End Property
    Public ReadOnly Property ParentWeb() As SPWeb
        Get
            Return mWeb
        End Get
    End Property
    Public ReadOnly Property RootFolder() As SPFolder
        Get
            Return New SPFolder(Me, "", Nothing)
        End Get
    End Property
    ''' <summary>"Lists/Title" for a list, "Title" for a document library.</summary>
    Friend ReadOnly Property RootUrl() As String
        Get
            Return If(mBaseType = SPBaseType.DocumentLibrary, "", "Lists/") & mTitle
        End Get
    End Property
    Public ReadOnly Property Items() As SPListItemCollection
        Get
            Return GetItems(New SPQuery With {.ViewAttributes = "Scope=""Recursive"""})
        End Get
    End Property

    ''' <summary>Settings such as EnableFolderCreation live in memory, so there is nothing to save.</summary>
    Public Sub Update()
    End Sub

    Public Function GetItems(ByVal query As SPQuery) As SPListItemCollection
        Return Caml.Run(Me, query)
    End Function
    Public Function GetItemById(ByVal id As Integer) As SPListItem
        Dim row As ItemRow = Rows.Find(Function(r) r.ID = id)
        If row Is Nothing Then Throw New ArgumentException("Item does not exist. It may have been deleted by another user.")
        Return New SPListItem(Me, row)
    End Function

    Friend Sub AddFolder(ByVal path As String)
        Dim sofar As String = ""
        For Each part As String In path.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            sofar &= If(sofar = "", "", "/") & part
            Folders.Add(sofar)
        Next
    End Sub
    Friend Function FolderExists(ByVal path As String) As Boolean
        Return path = "" OrElse Folders.Contains(path)
    End Function
    ''' <summary>The row whose folder and file name (or "&lt;ID&gt;_.000") make up path, or Nothing.</summary>
    Friend Function FindRow(ByVal path As String) As ItemRow
        Return Rows.Find(Function(r) r.Path().Equals(path, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Stores a row: a new one (ID 0) gets the next ID, and both get Modified stamped.</summary>
    Friend Sub Save(ByVal row As ItemRow)
        If row.ID = 0 Then
            row.ID = mNextID
            If Not row.Values.ContainsKey("Created") Then row.Values("Created") = Now
            If mAllowContentTypes AndAlso Not row.Values.ContainsKey("ContentType") Then
                row.Values("ContentType") = If(mBaseType = SPBaseType.DocumentLibrary, "Document", "Item")
            End If
            If row.Name Is Nothing Then row.Name = row.ID & "_.000"
            Rows.Add(row)
        End If
        mNextID = Math.Max(mNextID, row.ID + 1)
        row.Values("ID") = row.ID
        row.Values("Modified") = Now
    End Sub
End Class

Public Class SPFieldTypeDefinition
    Public ReadOnly BaseRenderingTypeName As String
    Friend Sub New(ByVal name As String)
        BaseRenderingTypeName = name
    End Sub
End Class

Public Class SPField
    ''' <summary>
    ''' Every field here gets a new random Id, including the base fields ID, Title, Created and
    ''' Modified; in SharePoint those built-in fields carry the same fixed Ids on every list.
    ''' </summary>
    Private mId As Guid = Guid.NewGuid()
    Friend mList As SPList
    Friend mInternalName As String
    Friend mTitle As String
    Friend mType As SPFieldType
    Friend mFromBaseType As Boolean
    Friend mReadOnly As Boolean
    Friend mDefault As String
    Friend MaxLength As Integer = -1
    Friend ColName As String
    Friend LookupList As String
    Friend ShowField As String = "Title"
    Friend ResultType As String
    Friend Multiple As Boolean

    Public ReadOnly Property Id() As Guid
        Get
            Return mId
        End Get
    End Property
    Public ReadOnly Property InternalName() As String
        Get
            Return mInternalName
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property
    Public ReadOnly Property Type() As SPFieldType
        Get
            Return mType
        End Get
    End Property
    Public ReadOnly Property TypeAsString() As String
        Get
            Return mType.ToString()
        End Get
    End Property
    Public ReadOnly Property FromBaseType() As Boolean
        Get
            Return mFromBaseType
        End Get
    End Property
    Public ReadOnly Property ReadOnlyField() As Boolean
        Get
            Return mReadOnly
        End Get
    End Property
    Public ReadOnly Property DefaultValue() As String
        Get
            Return mDefault
        End Get
    End Property
    Public ReadOnly Property FieldTypeDefinition() As SPFieldTypeDefinition
        Get
            Return New SPFieldTypeDefinition(TypeAsString)
        End Get
    End Property
    Public ReadOnly Property SchemaXml() As String
        Get
            ' The schema here has at most six attributes: ID, Name, DisplayName, Type, ColName and
            ' MaxLength. SharePoint's field schema also holds further attributes, such as
            ' StaticName.
            Dim x As New XElement("Field", New XAttribute("ID", mId.ToString("B")), New XAttribute("Name", mInternalName),
                                  New XAttribute("DisplayName", mTitle), New XAttribute("Type", TypeAsString), New XAttribute("ColName", ColName))
            If MaxLength >= 0 Then x.SetAttributeValue("MaxLength", MaxLength)
            Return x.ToString()
        End Get
    End Property

    ''' <summary>Converts a value set by a caller, or read from the store's file, to the stored form.</summary>
    Friend Function ToStored(ByVal value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Dim text As String = TryCast(value, String)
        Select Case mType
            Case SPFieldType.Counter, SPFieldType.Integer
                Return CInt(If(text IsNot Nothing, Double.Parse(text, CultureInfo.InvariantCulture), value))
            Case SPFieldType.Number, SPFieldType.Currency
                Return If(text IsNot Nothing, Double.Parse(text, CultureInfo.InvariantCulture), CDbl(value))
            Case SPFieldType.DateTime
                Return If(text IsNot Nothing, Date.Parse(text, CultureInfo.InvariantCulture), CDate(value))
            Case SPFieldType.Boolean
                Return CBool(value)
            Case SPFieldType.Lookup, SPFieldType.User
                Dim ids As New List(Of Integer)
                If TypeOf value Is IEnumerable(Of SPFieldLookupValue) Then
                    ids.AddRange(DirectCast(value, IEnumerable(Of SPFieldLookupValue)).Select(Function(v) v.LookupId))
                ElseIf text IsNot Nothing AndAlso text.Contains(";#") Then
                    Dim parts() As String = Split(text, ";#")
                    For i As Integer = 0 To parts.Length - 1 Step 2
                        ids.Add(CInt(parts(i)))
                    Next
                ElseIf text IsNot Nothing Then
                    ids.AddRange(text.Split(","c).Select(Function(s) CInt(s)))
                Else
                    ids.Add(CInt(value))
                End If
                If Multiple Then Return ids
                Return ids(0)
            Case Else
                Return CStr(value)
        End Select
    End Function

    ''' <summary>The value a caller reads: lookups and users as "&lt;id&gt;;#&lt;text&gt;" or collections, calculated values as "&lt;type&gt;;#&lt;value&gt;".</summary>
    Friend Function ToValue(ByVal stored As Object) As Object
        If stored Is Nothing Then Return Nothing
        Select Case mType
            Case SPFieldType.Lookup, SPFieldType.User
                If Not Multiple Then Return stored & ";#" & LookupText(CInt(stored))
                If mType = SPFieldType.User Then
                    Dim users As New SPFieldUserValueCollection
                    users.AddRange(DirectCast(stored, List(Of Integer)).Select(Function(id) New SPFieldUserValue(mList.ParentWeb, id & ";#" & LookupText(id))))
                    Return users
                End If
                Dim values As New SPFieldLookupValueCollection
                values.AddRange(DirectCast(stored, List(Of Integer)).Select(Function(id) New SPFieldLookupValue(id, LookupText(id))))
                Return values
            Case SPFieldType.Calculated
                Return ResultType & ";#" & CStr(stored)
            Case Else
                Return stored
        End Select
    End Function

    ''' <summary>The text of a lookup (ShowField of that item of the lookup list) or a user (Name).</summary>
    Friend Function LookupText(ByVal id As Integer) As String
        If mType = SPFieldType.User Then
            Dim user As SPUser = mList.ParentWeb.SiteUsers.Find(id)
            Return If(user Is Nothing, "", user.Name)
        End If
        Dim target As SPList = mList.ParentWeb.Lists(LookupList)
        Dim row As ItemRow = target.Rows.Find(Function(r) r.ID = id)
        If row Is Nothing OrElse Not row.Values.ContainsKey(ShowField) Then Return ""
        Return CStr(target.Fields.GetFieldByInternalName(ShowField).ToValue(row.Values(ShowField)))
    End Function

    ''' <summary>What queries compare: numbers, dates and booleans as such, lookups on their text, the rest as text.</summary>
    Friend Function ToComparable(ByVal stored As Object) As Object
        If stored Is Nothing Then Return Nothing
        Select Case mType
            Case SPFieldType.Counter, SPFieldType.Integer, SPFieldType.Number, SPFieldType.Currency
                Return CDbl(stored)
            Case SPFieldType.DateTime
                Return CDate(stored)
            Case SPFieldType.Boolean
                Return CBool(stored)
            Case SPFieldType.Lookup, SPFieldType.User
                If Multiple Then Return String.Join(";", DirectCast(stored, List(Of Integer)).Select(Function(id) LookupText(id)))
                Return LookupText(CInt(stored))
            Case Else
                Return CStr(stored)
        End Select
    End Function

    ''' <summary>Parses the text of a CAML Value element as this field's queries compare it.</summary>
    Friend Function ParseComparable(ByVal text As String) As Object
        Select Case mType
            Case SPFieldType.Counter, SPFieldType.Integer, SPFieldType.Number, SPFieldType.Currency
                Return Double.Parse(text, CultureInfo.InvariantCulture)
            Case SPFieldType.DateTime
                Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            Case SPFieldType.Boolean
                Return text = "1" OrElse text.Equals("true", StringComparison.OrdinalIgnoreCase)
            Case Else
                Return text
        End Select
    End Function
End Class

Public Class SPFieldLookup
    Inherits SPField
    ''' <summary>
    ''' AllowMultipleValues is read-only in this stub and only mirrors the Multiple attribute read
    ''' from the field's XML; in SharePoint it can also be set on the lookup field.
    ''' </summary>
    Public ReadOnly Property AllowMultipleValues() As Boolean
        Get
            Return Multiple
        End Get
    End Property
End Class

Public Class SPFieldCollection
    Implements IEnumerable
    Private mList As SPList
    Private mFields As New List(Of SPField)
    Friend Sub New(ByVal list As SPList)
        mList = list
    End Sub

    Friend Function AddBase(ByVal internalName As String, ByVal title As String, ByVal type As SPFieldType, ByVal colName As String) As SPField
        Dim field As New SPField With {.mList = mList, .mInternalName = internalName, .mTitle = title, .mType = type,
                                       .mFromBaseType = True, .mReadOnly = True, .ColName = colName}
        mFields.Add(field)
        Return field
    End Function
    Friend Sub AddField(ByVal x As XElement)
        Dim type As SPFieldType = [Enum].Parse(GetType(SPFieldType), x.@Type)
        Dim field As SPField = If(type = SPFieldType.Lookup OrElse type = SPFieldType.User, New SPFieldLookup, New SPField)
        With field
            .mList = mList
            .mInternalName = x.@Name
            .mTitle = If(x.@Title, x.@Name)
            .mType = type
            .mReadOnly = x.@ReadOnly = "true" OrElse type = SPFieldType.Calculated OrElse type = SPFieldType.Computed
            .mDefault = x.@Default
            .MaxLength = If(x.@MaxLength Is Nothing, -1, CInt(x.@MaxLength))
            .ColName = If(x.@ColName, x.@Name)
            .LookupList = x.@List
            .ShowField = If(x.@ShowField, "Title")
            .ResultType = x.@ResultType
            .Multiple = x.@Multiple = "true"
        End With
        mFields.Add(field)
    End Sub

    ''' <summary>The field with that internal name, else that display title, else Nothing.</summary>
    Friend Function Find(ByVal name As String) As SPField
        Return If(mFields.Find(Function(f) f.InternalName = name), mFields.Find(Function(f) f.Title = name))
    End Function
    Friend Function Find(ByVal id As Guid) As SPField
        Return mFields.Find(Function(f) f.Id = id)
    End Function

    ''' <summary>The field with that display title (or internal name); throws when the list has none.</summary>
    Default Public ReadOnly Property Item(ByVal strDisplayName As String) As SPField
        Get
            Dim field As SPField = Find(strDisplayName)
            If field Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range: " & strDisplayName)
            Return field
        End Get
    End Property
    Public Function GetFieldByInternalName(ByVal strName As String) As SPField
        Dim field As SPField = mFields.Find(Function(f) f.InternalName = strName)
        If field Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range: " & strName)
        Return field
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mFields.GetEnumerator()
    End Function
End Class

Public Class SPFolder
    Private mList As SPList
    Private mPath As String
    Private mUrl As String

    ''' <summary>A folder of list at path below its root ("" is the root); list Nothing for a URL that no list holds.</summary>
    Friend Sub New(ByVal list As SPList, ByVal path As String, ByVal url As String)
        mList = list
        mPath = path
        mUrl = url
    End Sub
    Public ReadOnly Property Exists() As Boolean
        Get
            Return mList IsNot Nothing AndAlso mList.FolderExists(mPath)
        End Get
    End Property
    Public ReadOnly Property Url() As String
        Get
            If mList Is Nothing Then Return mUrl.Trim("/"c)
            Return mList.RootUrl & If(mPath = "", "", "/" & mPath)
        End Get
    End Property
    Public ReadOnly Property ServerRelativeUrl() As String
        Get
            Return mList.ParentWeb.ServerRelativeUrl.TrimEnd("/"c) & "/" & Url
        End Get
    End Property
End Class

Public Class SPFile
    Private mList As SPList
    Private mRow As ItemRow
    Friend Sub New(ByVal list As SPList, ByVal row As ItemRow)
        If row Is Nothing Then Throw New IO.FileNotFoundException("The file does not exist.")
        mList = list
        mRow = row
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return mRow.Name
        End Get
    End Property
    Public ReadOnly Property Url() As String
        Get
            Return mList.RootUrl & "/" & mRow.Path()
        End Get
    End Property
    Public ReadOnly Property Item() As SPListItem
        Get
            Return New SPListItem(mList, mRow)
        End Get
    End Property
    Public Function OpenBinary() As Byte()
        Return DirectCast(mRow.Content.Clone(), Byte())
    End Function
    Public Function OpenBinaryStream() As IO.Stream
        Return New IO.MemoryStream(OpenBinary(), False)
    End Function
    Public Sub SaveBinary(ByVal file() As Byte)
        mRow.Content = DirectCast(file.Clone(), Byte())
        mList.Save(mRow)
    End Sub

    ''' <summary>
    ''' Moves the file to a URL of the same list, absolute or relative to the web. A document
    ''' takes the new folder and name; a list item moves into the folder and keeps its name.
    ''' </summary>
    Public Sub MoveTo(ByVal newUrl As String, Optional ByVal bOverwrite As Boolean = False)
        Dim target As SPList = Nothing, path As String = ""
        mList.ParentWeb.Locate(newUrl, target, path)
        If target IsNot mList Then Throw New SPException("The destination is not in the list of the file: " & newUrl)
        Dim folder As String = If(path.Contains("/"), path.Substring(0, path.LastIndexOf("/"c)), "")
        If Not mList.FolderExists(folder) Then Throw New SPException("The destination folder does not exist: " & newUrl)
        If mList.BaseType = SPBaseType.DocumentLibrary Then
            Dim existing As ItemRow = mList.FindRow(path)
            If existing IsNot Nothing AndAlso existing IsNot mRow Then
                If Not bOverwrite Then Throw New SPException("A file with the name " & path & " already exists.")
                mList.Rows.Remove(existing)
            End If
            mRow.Name = path.Substring(path.LastIndexOf("/"c) + 1)
        End If
        mRow.Folder = folder
        mList.Save(mRow)
    End Sub
End Class

Public Class SPFileCollection
    Private mWeb As SPWeb
    Friend Sub New(ByVal web As SPWeb)
        mWeb = web
    End Sub
    ''' <summary>Stores a document at a URL in a document library; its folder must exist.</summary>
    Public Function Add(ByVal urlOfFile As String, ByVal file() As Byte, ByVal overwrite As Boolean) As SPFile
        Dim list As SPList = Nothing, path As String = ""
        mWeb.Locate(urlOfFile, list, path)
        If list Is Nothing OrElse list.BaseType <> SPBaseType.DocumentLibrary Then Throw New SPException("No document library holds " & urlOfFile)
        Return New SPFile(list, StoreDocument(list, path, file, overwrite, Nothing))
    End Function

    Friend Shared Function StoreDocument(ByVal list As SPList, ByVal path As String, ByVal file() As Byte, ByVal overwrite As Boolean, ByVal values As Dictionary(Of String, Object)) As ItemRow
        Dim folder As String = If(path.Contains("/"), path.Substring(0, path.LastIndexOf("/"c)), "")
        If Not list.FolderExists(folder) Then Throw New SPException("The folder does not exist: " & folder)
        Dim row As ItemRow = list.FindRow(path)
        If row IsNot Nothing AndAlso Not overwrite Then Throw New SPException("A file with the name " & path & " already exists.")
        If row Is Nothing Then row = New ItemRow With {.Folder = folder, .Name = path.Substring(path.LastIndexOf("/"c) + 1)}
        If values IsNot Nothing Then
            For Each pair In values.Where(Function(v) list.Fields.Find(v.Key) IsNot Nothing AndAlso Not list.Fields.Find(v.Key).ReadOnlyField)
                row.Values(pair.Key) = pair.Value
            Next
        End If
        row.Content = DirectCast(file.Clone(), Byte())
        list.Save(row)
        Return row
    End Function
End Class
