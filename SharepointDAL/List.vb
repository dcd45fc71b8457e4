' Wraps one SharePoint list or document library as a record set whose columns are the Field
' members declared on the runtime class of the instance. An Init overload opens the site, web and
' list, then GetFields collects those Field members by reflection and GetSPFields binds each one
' to the list's SPField by internal name, so an Init call comes before any loading or writing.
' LoadAll or Query builds an SPQuery through CreateQuery, and the Move methods copy the item at
' the 1-based CurrentItem into the fields through GetCurrentItem; AddNew, Update, Delete and Undo
' work from those same fields. GetDataTable and UpdateFromDataTable carry the same data as a
' DataTable, while WriteFormControls and ReadFormControls copy field values to and from bound UI
' controls. Many public methods begin with ResetError and report failure through SetError and a
' nonzero return instead of throwing.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports System.Globalization
Imports System.Web


''' <summary>
''' The columns are not listed here: GetFields reflects over Me.GetType(), so the Field members of
''' the runtime class, chosen by InterfaceMode, become FieldsCollection, and Init ties each to a
''' SharePoint column.
''' </summary>
Public Class List
    Inherits BaseClass

    ''' <summary>
    ''' Init(SPWeb) and Init(SPSite, SPWeb) return 1 without opening anything when this is blank.
    ''' The name is looked up in _SPWeb.Lists and is also used as the TableName of the DataTable
    ''' that GetDataTable builds.
    ''' </summary>
    Public ListName As String = "" 'Nome della Sharepoint List

    ''' <summary>
    ''' Both are set by the Init overloads for reference only; the connection itself lives in
    ''' _SPSite and _SPWeb.
    ''' </summary>
    Public SPSite As String 'SPSite name
    Public SPWeb As String 'SPWeb name

    'Found objects
    Public _SPList As SPList '                       ' SharePoint List
    Public _SPSite As SPSite '                       ' SharePoint Site
    Public _SPRootWeb As SPWeb '                     ' SharePoint RootWeb
    Public _SPWeb As SPWeb '                         ' SharePoint Web
    Public _SPListItemCollection As SPListItemCollection '  'SharePoint list items
    Public _SPListItem As SPListItem '               ' SharePoint ListItem class
    ''' <summary>
    ''' CreateQuery replaces this object before every load, so settings made directly on it are lost
    ''' at the next LoadAll or GetDataTable; the CAMLQueryString property keeps its text in
    ''' mCAMLQueryString so that it survives.
    ''' </summary>
    Public _SPQuery As New SPQuery '                 ' SharePoint Query Class
    Public InsertMode As Boolean = False '           ' Inser mode (Not implemented at moment. Exist a bug)
    ''' <summary>
    ''' In GetFields, Property mode scans properties whose type is named Field, while Public and
    ''' Private modes scan fields; Private mode reads each one by reflection and Public mode reads
    ''' it with CallByName.
    ''' </summary>
    Public InterfaceMode As InterfaceModeEnum = InterfaceModeEnum.Public ' Public fields, Property members or Private (any access) fields
    ''' <summary>
    ''' Copied from the list by every Init. DocumentLibrary picks the file paths in Update,
    ''' UpdateDocument, RenameDocument, MoveToFolder and UpdateFromDataTable.
    ''' </summary>
    Public BaseType As SPBaseType = SPBaseType.Unused '               ' List base type 
    ''' <summary>
    ''' Copied into SPQuery.RowLimit on each load. Without paging only this many items come back: a
    ''' list of 1,200 items with the default 500 yields the first 500 only.
    ''' </summary>
    Public RowLimit As Integer = 500 'Records form extracted on each Reader.ExecuteQuery
    ''' <summary>
    ''' Rebuilt by GetFields at every Init, in the order reflection returns the members; each Field
    ''' in it points back to this instance through _List.
    ''' </summary>
    Public FieldsCollection As Fields
    ''' <summary>
    ''' When True, GetDataTable adds text columns named field$ID and field$ for each Lookup field,
    ''' and also field$LOGINNAME for each User field, and GetDataTableSetField fills them with IDs,
    ''' display values and login names.
    ''' </summary>
    Public IncludeLookUpValuesInDataTable As Boolean = False
    ''' <summary>
    ''' Holds the last table built by GetDataTable; UpdateFromDataTable() without an argument writes
    ''' it back, and Dispose disposes it.
    ''' </summary>
    Public DataTable As DataTable


    ''' <summary>
    ''' Loop variables shared by GetFields and the reflection helpers; they hold data only while
    ''' GetFields runs.
    ''' </summary>
    Private mRefFieldsInfo() As System.Reflection.FieldInfo
    Private mRefFieldInfo As System.Reflection.FieldInfo
    Private mRefPropertiesInfo() As System.Reflection.PropertyInfo
    Private mRefPropertyInfo As System.Reflection.PropertyInfo
    Private mFieldsList As String = ""    '                ' String stylized (field1, field2, field3 ...fieldN). Used by SELECT statment



    ''' <summary>
    ''' True from any AddNew until Update, Undo or a failed Update ends it. While it is set, no
    ''' server item exists yet, so Delete and DeleteAll return 0 without doing anything.
    ''' </summary>
    Private mAddNewState As Boolean = False '         ' True if AddNew method is active
    ''' <summary>
    ''' When non-empty and the list allows content types, CreateQuery adds an Equals filter on the
    ''' Content Type column for this value to every query.
    ''' </summary>
    Private mContentType As String = "" '            ' Content type
    ''' <summary>
    ''' Used by CreateQuery only while mCAMLQueryString is Nothing or empty; its WhereFieldsGroup
    ''' gets the content type group added and removed around each build.
    ''' </summary>
    Private mCAMLQuery As New CAMLQuery  '   ' Used to built query withour CAMLQueryString but by CAMLQuery Class
    ''' <summary>
    ''' Filled by GetSPFields from the list's Content Type column; it is the left side of the
    ''' content type filter in CreateQuery.
    ''' </summary>
    Private mContentTypeField As New Field '         ' Field ContentType
    Private mOverrideCAMLQuery As Boolean = False '   ' If Tru than override the CAMLQuery
    ''' <summary>
    ''' Once set, CreateQuery runs this text on every later load instead of building from
    ''' mCAMLQuery, until CAMLQueryString is set back to Nothing or an empty string.
    ''' </summary>
    Private mCAMLQueryString As String = Nothing '    ' Query set through CAMLQueryString, used by every load

    ''' <summary>
    ''' Page number of the last load, counted from 1; 0 before any load.
    ''' </summary>
    Public ReadOnly Property CurrentPage As Integer
        Get
            Return mCurrentPage
        End Get
    End Property
    ''' <summary>
    ''' 1-based position of the current item in _SPListItemCollection; 0 means no item is current,
    ''' and GetCurrentItem then changes nothing.
    ''' </summary>
    Public ReadOnly Property CurrentItem As Integer
        Get
            Return mCurrentItem
        End Get
    End Property

    'declare private member
    Private mDocLibSourceFileName As String = "" '   ' Source File Name
    ''' <summary>
    ''' In a document library this is the file path below the library's root folder for the next
    ''' upload; for other lists Update treats it as the folder in which the new item is created.
    ''' </summary>
    Private mDocLibDestFileName As String = "" '     ' Destination File Name
    ''' <summary>
    ''' Bytes that Update uploads as a new library file in add state, or that UpdateDocument saves
    ''' over an existing file; Update clears it after an upload.
    ''' </summary>
    Private mDocLibBinary() As Byte = Nothing
    Private mDocLibFileName As String = ""
    Private mDocLibBinaryStream As System.IO.Stream = Nothing
    ''' <summary>
    ''' Passed to Files.Add as its overwrite flag when Update uploads a new file.
    ''' </summary>
    Private mOverWriteExistingDocument As Boolean = False


    ''' <summary>
    ''' The getter ignores the stored value: it returns the name of the current item's file, or an
    ''' empty string when no item is loaded or the item has no file, because any exception is
    ''' swallowed.
    ''' </summary>
    Public Property DocLibFileName() As String
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            mDocLibFileName = ""
            Try
                mDocLibFileName = _SPListItem.File.Name
                Return mDocLibFileName
            Catch ex As Exception
                Return mDocLibFileName
            End Try
        End Get
        'declared the property's set definition
        Set(ByVal Value As String)
            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member   
            mDocLibFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Each read calls OpenBinaryStream on the current item's file and so returns a new stream, or
    ''' Nothing when there is no item or file; the value given to the setter is replaced at the next
    ''' read.
    ''' </summary>
    Public Property DocLibBinaryStream() As System.IO.Stream
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            mDocLibBinaryStream = Nothing
            Try
                mDocLibBinaryStream = _SPListItem.File.OpenBinaryStream()
                Return mDocLibBinaryStream
            Catch ex As Exception
                Return mDocLibBinaryStream
            End Try
        End Get
        'declared the property's set definition
        Set(ByVal Value As System.IO.Stream)
            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member   
            mDocLibBinaryStream = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter always reads the current item's file content from the server, or gives Nothing,
    ''' so it does not return bytes passed to AddNew; the setter fills mDocLibBinary, which Update
    ''' and UpdateDocument use.
    ''' </summary>
    Public Property DocLibBinary() As Byte()
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            mDocLibBinary = Nothing
            Try
                mDocLibBinary = _SPListItem.File.OpenBinary()
                Return mDocLibBinary
            Catch ex As Exception
                Return mDocLibBinary
            End Try
        End Get
        'declared the property's set definition
        Set(ByVal Value As Byte())
            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member
            mDocLibBinary = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter cleans the name before storing it, so the value read back can differ from the
    ''' value written.
    ''' </summary>
    Public Property DocLibDestFileName() As String
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            Return mDocLibDestFileName
        End Get
        'declared the property's set definition
        Set(ByVal Value As String)

            ' Value is a ByVal parameter and thus a local variable, so passing it ByRef lets
            ' GetValidLibDestFile rewrite it in place; the Boolean result is not used. For example
            ' "Q1 #2.docx" is stored as "Q1 _2.docx".
            GetValidLibDestFile(Value)

            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member
            mDocLibDestFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stored; AddNew(SourceFileName, DestFileName) reads the local file at this path, and
    ''' Update names it in error messages.
    ''' </summary>
    Public Property DocLibSourceFileName() As String
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            Return mDocLibSourceFileName
        End Get
        'declared the property's set definition
        Set(ByVal Value As String)
            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member
            mDocLibSourceFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Refreshed from _SPListItemCollection.Count by ItemsCount and after each load; it is the
    ''' upper bound for mCurrentItem.
    ''' </summary>
    Private mItemsCount As Integer = 0
    Private mCurrentPage As Integer = 0
    Private mCurrentItem As Integer = 0


    Public Property OverrideCAMLQuery() As Boolean
        Get
            Return mOverrideCAMLQuery
        End Get
        Set(ByVal value As Boolean)
            mOverrideCAMLQuery = value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the builder changes the filter that CreateQuery uses for later loads, unless a
    ''' CAMLQueryString is set, which takes precedence.
    ''' </summary>
    Public Property CAMLQuery() As CAMLQuery
        Get
            Return mCAMLQuery
        End Get
        Set(ByVal value As CAMLQuery)
            mCAMLQuery = value
        End Set
    End Property
    ''' <summary>
    ''' The setter trims the value, so " Task " filters on "Task"; setting Nothing throws, since
    ''' Trim is called on it.
    ''' </summary>
    Public Property ContentType() As String
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            Return mContentType
        End Get
        'declared the property's set definition
        Set(ByVal Value As String)
            'assign the value that were passed though a code trying to 
            'set the value of this property in to our private member
            mContentType = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the live SPQuery, so after a load it returns the query that actually ran,
    ''' which may be the builder's output or the default all-items filter rather than the text last
    ''' set.
    ''' </summary>
    Public Property CAMLQueryString() As String
        Get
            Return _SPQuery.Query
        End Get
        Set(ByVal value As String)
            _SPQuery.Query = value
            mCAMLQueryString = value
        End Set
    End Property
    Private mPaged As Boolean = False
    ''' <summary>
    ''' GetDataTable overwrites the backing field with its own Paged argument and sets it back to
    ''' False on return.
    ''' </summary>
    Public Property Paged() As Boolean
        Get
            Return mPaged
        End Get
        Set(ByVal value As Boolean)
            mPaged = value
        End Set
    End Property

    Public ReadOnly Property AddNewState() As Boolean
        'declared the property's get definition
        Get
            'return value of the private member when somebody through a code 
            'is trying to read the value of this property
            Return mAddNewState
        End Get
    End Property
    ''' <summary>
    ''' Reads Count live from the loaded collection. When no collection is loaded, as after
    ''' GetItemByID or GetDataTable with disposal, the exception is recorded through SetError and
    ''' the last cached count is returned.
    ''' </summary>
    Public ReadOnly Property ItemsCount() As Integer
        Get
            ResetError()
            Try
                mItemsCount = _SPListItemCollection.Count
            Catch ex As Exception
                SetError(ex, [Err].Number, "List.ItemsCount", ex.Message)
            End Try
            Return mItemsCount
        End Get
    End Property
    Function UpdateBatch()
        Return 0
    End Function
    ''' <summary>
    ''' Fields are blanked so Update falls back to each column's default value; the document members
    ''' are set directly, bypassing the property setter that cleans names.
    ''' </summary>
    Public Function AddNew() As Integer
        ResetError()
        mAddNewState = True
        BlankFields()
        mDocLibSourceFileName = ""
        mDocLibDestFileName = ""
        mDocLibBinary = Nothing
        Return 0
    End Function
    ''' <summary>
    ''' For ordinary lists DestinationFolder names the folder in which Update creates the item;
    ''' going through DocLibDestFileName cleans the name first, keeping '/' separators.
    ''' </summary>
    Public Function AddNew(ByVal DestinationFolder As String) As Integer
        ResetError()
        mAddNewState = True
        BlankFields()
        DocLibSourceFileName = ""
        DocLibDestFileName = DestinationFolder
        DocLibBinary = Nothing
        mOverWriteExistingDocument = False
        Return 0
    End Function
    ''' <summary>
    ''' The file is read into memory at once; if that fails, the error is recorded and its number
    ''' returned. On success the function ends without Return, so it yields 0, the Integer default.
    ''' </summary>
    Public Function AddNew(ByVal SourceFileName As String, ByVal DestFileName As String, Optional ByVal OverWrite As Boolean = False) As Integer
        ResetError()
        mAddNewState = True
        BlankFields()
        DocLibSourceFileName = SourceFileName
        DocLibDestFileName = DestFileName
        DocLibBinary = Nothing
        mOverWriteExistingDocument = OverWrite
        Try
            DocLibBinary = System.IO.File.ReadAllBytes(SourceFileName)
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.AddNew", "FileName=" & SourceFileName)
            Return [Err].Number
        End Try
    End Function
    ''' <summary>
    ''' Runs a one-off CAML query for the ID and returns the first match, or Nothing when nothing
    ''' matches, since indexing an empty collection throws and is caught. It changes neither
    ''' _SPListItem nor the current position. For ID 42 the query compares the Counter field ID with
    ''' 42.
    ''' </summary>
    Public Function GetItemByIDCAML(ByVal ItemID As Integer) As SPListItem
        ResetError()
        Dim sCAML As String = "<Where><Eq><FieldRef Name='ID' /><Value Type='Counter'>" & ItemID.ToString & "</Value></Eq></Where>"
        Dim foundItem As SPListItem = Nothing
        Dim tempcoll
        Dim queryObj
        Try
            queryObj = New SPQuery
            queryObj.Query = sCAML
            tempcoll = _SPList.GetItems(queryObj)
            foundItem = tempcoll(0)
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.GetItemByIDCAML", "ID = " & ItemID & " CAML=" & sCAML)
        End Try
        Return foundItem
    End Function

    ''' <summary>
    ''' Loads one item by ID and makes it the current item, and returns 0 on success, the Integer
    ''' default.
    ''' </summary>
    Public Function GetItemByID(ByVal ItemID As Integer) As Integer
        ResetError()
        ' The collection must go: GetCurrentItem otherwise replaces _SPListItem with the
        ' collection entry at mCurrentItem - 1 and would load another item.
        If _SPListItemCollection IsNot Nothing Then
            _SPListItemCollection = Nothing
        End If
        Try
            _SPListItem = _SPList.GetItemById(ItemID)
            ' Any non-zero position makes GetCurrentItem copy values; with no collection it reads
            ' _SPListItem as set above.
            mCurrentItem = 1
            GetCurrentItem()
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.GetItemByID", "ID = " & ItemID)
            Return [Err].Number
        End Try
    End Function

    ''' <summary>
    ''' Copies the current item to a folder of this list or of the list given. The target is web
    ''' URL, root folder, DestinationFolder and FileName joined with '/': root folder "Docs", folder
    ''' "Archive" and name "a.docx" give web URL &amp; "/Docs/Archive/a.docx".
    ''' </summary>
    Public Function CopyTo(ByVal DestinationFolder As String, Optional ByVal FileName As String = "", Optional ByVal SPlist As SPList = Nothing, Optional ByVal CreateFolders As Boolean = False) As Integer
        ResetError()
        Dim itemFile As SPFile = Nothing
        Dim NewFileName As String = ""
        If SPlist Is Nothing Then SPlist = _SPList
        ' With CreateFolders the missing levels of DestinationFolder are created in the target
        ' list before copying.
        If CreateFolders Then CreateFolder(DestinationFolder, SPlist)
        Try
            itemFile = _SPWeb.GetFile(_SPListItem.Url)
            Select Case BaseType
                Case SPBaseType.DocumentLibrary
                    NewFileName = SPlist.ParentWeb.Url & "/" & SPlist.RootFolder.Url & "/" & DestinationFolder & "/" & FileName
                Case Else
                    NewFileName = SPlist.ParentWeb.Url & "/" & SPlist.RootFolder.Url & "/" & DestinationFolder & "/" & FileName
            End Select


            _SPListItem.CopyTo(NewFileName)
            Return 0
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.CopyTo", [Err].Description & " Destination=" & NewFileName)
            Return [Err].Number
        End Try
    End Function

    Public Function RenameDocument(ByVal FileName As String) As Integer
        ResetError()
        Dim postUrl As String = ""
        Try

            Select Case BaseType
                Case SPBaseType.DocumentLibrary
                    ' The new URL is in the document's own folder, so only its name changes.
                    postUrl = _SPListItem.ParentList.ParentWeb.Url & "/" & Mid(_SPListItem.File.Url, 1, InStrRev(_SPListItem.File.Url, "/")) & FileName
                Case Else
            End Select

            ' Example: a file URL "Docs/Sub/old.docx" has its last '/' at position 9, so Mid keeps
            ' "Docs/Sub/" and renaming to "new.docx" moves it to web URL & "/Docs/Sub/new.docx".
            _SPListItem.File.MoveTo(postUrl)
            ' Reloads the field values after the move so they show the item under its new name.
            GetCurrentItem()
            Return 0
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.RenameDocument", [Err].Description & " Filename=" & FileName)
            Return [Err].Number
        End Try
    End Function
    ''' <summary>
    ''' Saves the bytes over the current library file in place; for other base types nothing is
    ''' written and the function falls through to return 0. Update calls it with mDocLibBinary when
    ''' asked to update the document.
    ''' </summary>
    Public Function UpdateDocument(ByVal Binary() As Byte) As Integer
        ResetError()
        Dim postUrl As String = ""

        Try
            Select Case BaseType
                Case SPBaseType.DocumentLibrary
                    postUrl = _SPListItem.ParentList.ParentWeb.Url & "/" & _SPListItem.File.Url
                    _SPListItem.File.SaveBinary(Binary)
                    Return 0
                Case Else
            End Select



        Catch ex As Exception
            SetError(ex, [Err].Number, "List.RenameDocument", [Err].Description & " Filename=" & _SPListItem.File.Url)
            Return [Err].Number
        End Try
    End Function

    ''' <summary>
    ''' Moves the current item's file under DestinationFolder in the list's root folder and returns
    ''' True or False rather than an error number; overwrite is True, so a file already at the
    ''' target is replaced.
    ''' </summary>
    Public Function MoveToFolder(ByVal DestinationFolder As String, Optional ByVal CreateFolders As Boolean = False) As Boolean
        ResetError()
        Dim itemFile As SPFile = Nothing
        Dim NewFileName As String = ""

        If CreateFolders Then CreateFolder(DestinationFolder)
        Try
            itemFile = _SPWeb.GetFile(_SPListItem.Url)
            Select Case BaseType
                Case SPBaseType.DocumentLibrary
                    ' Libraries keep the file name. For other lists the name is built from the
                    ' item ID, so ID 17 moves to root folder & "/" & DestinationFolder &
                    ' "/17.000".
                    NewFileName = _SPList.RootFolder.Url & "/" & DestinationFolder & "/" & _SPListItem.Name
                Case Else
                    NewFileName = _SPList.RootFolder.Url & "/" & DestinationFolder & "/" & _SPListItem.ID.ToString & ".000"
            End Select
            itemFile.MoveTo(NewFileName, True)

            Return True


        Catch ex As Exception
            SetError(ex, [Err].Number, "List.MoveToFolder ", [Err].Description & " DestinatioFolder=" & NewFileName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the members directly, so DestFileName is not cleaned as it is through the
    ''' DocLibDestFileName setter; Update uploads BinaryFile under that name.
    ''' </summary>
    Public Sub AddNew(ByVal BinaryFile() As Byte, ByVal DestFileName As String, Optional ByVal OverWrite As Boolean = False)
        ResetError()
        mAddNewState = True
        BlankFields()
        mDocLibSourceFileName = ""
        mDocLibDestFileName = DestFileName
        mDocLibBinary = BinaryFile
        mOverWriteExistingDocument = OverWrite
    End Sub
    ''' <summary>
    ''' Drops every binding, after which WriteFormControls and ReadFormControls have nothing to
    ''' copy.
    ''' </summary>
    Public Sub ClearBoundControls()
        For Each BoundField As Field In FieldsCollection
            BoundField.BoundControls.Clear()
        Next
    End Sub
    ''' <summary>
    ''' Deletes the current server item. The loaded collection and mCurrentItem are left as they
    ''' are, so a LoadAll rebuilds a consistent view.
    ''' </summary>
    Public Function Delete() As Integer
        ResetError()
        If mAddNewState Then
            Return 0
        End If
        Try
            _SPListItem.Delete()
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.Delete", [Err].Description)
            Return [Err].Number
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' True only when this instance opened the object, so Dispose releases it; objects supplied by
    ''' the caller, as with Init(), are left open.
    ''' </summary>
    Private mPrivateSPSite As Boolean = False
    Private mPrivateSPWeb As Boolean = False

    ''' <summary>
    ''' Releases the web before the site it came from, and then the cached DataTable.
    ''' </summary>
    Public Sub Dispose()
        If mPrivateSPWeb Then _SPWeb.Dispose()
        If mPrivateSPSite Then _SPSite.Dispose()

        If DataTable IsNot Nothing Then
            DataTable.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Deletes only the items of the loaded collection, which is one page of at most RowLimit
    ''' items, not the whole list.
    ''' </summary>
    Public Function DeleteAll() As Integer
        ResetError()
        If mAddNewState Then
            Return 0
        End If
        Try
            ' Going backwards keeps the indexes still to visit valid, since each Delete shifts the
            ' later items down: with 3 items it deletes 2, then 1, then 0.
            For i As Integer = _SPListItemCollection.Count - 1 To 0 Step -1
                _SPListItemCollection.Delete(i)
            Next
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.DeleteAll", [Err].Description)
            Return [Err].Number
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Both are set by GetDataTable for the length of GetDataTableReadData and reset when it
    ''' returns.
    ''' </summary>
    Private mDisposeSPlistItemCollection As Boolean = False
    Private mDistinctFields() As String = Nothing
    ''' <summary>
    ''' Reads MaxLength from the field's schema XML, so MaxLength="255" gives 255; a missing
    ''' attribute makes .Value throw and yields -1. Schema XML that fails to load is outside the Try
    ''' and throws to the caller.
    ''' </summary>
    Private Function GetMaxLenght(ByVal SPField As Microsoft.SharePoint.SPField) As Integer
        Dim sXML As String = SPField.SchemaXml
        Dim XmlDoc As New Xml.XmlDocument
        XmlDoc.LoadXml(sXML)
        Try
            Return CInt(XmlDoc.GetElementsByTagName("Field").Item(0).Attributes("MaxLength").Value)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds, but does not run, a SQL SELECT against the ALLUSERDATA table, using the ColName
    ''' attribute of each field's schema and its Title as alias: two fields give "SELECT
    ''' ALLUSERDATA.c1 AS [A],ALLUSERDATA.c2 AS [B] FROM ... WHERE ALLUSERDATA.TP_LISTID ='&lt;list
    ''' id&gt;'".
    ''' </summary>
    Public Function GetSQLView() As String
        ResetError()
        Dim sFields As String = ""
        Dim sColName As String = ""
        Dim sField As Field
        Dim XmlDocSource As Xml.XmlDocument

        sFields = "SELECT "
        For Each sField In FieldsCollection

            Dim sSourceField As String = sField._SPField.SchemaXml
            XmlDocSource = New Xml.XmlDocument
            XmlDocSource.LoadXml(sSourceField)
            ' A field whose schema has no ColName attribute throws here, and the exception reaches
            ' the caller, since this method has no Try.
            sColName = XmlDocSource.GetElementsByTagName("Field").Item(0).Attributes("ColName").Value.ToString

            sFields &= "ALLUSERDATA." & sColName & " AS [" & sField.Title & "],"
        Next

        ' Drops the trailing comma added after the last column.
        sFields = Mid(sFields, 1, Len(sFields) - 1)
        sFields &= " FROM ALLUSERDATA WHERE ALLUSERDATA.TP_LISTID ='" & _SPList.ID.ToString & "'"
        XmlDocSource = Nothing

        Return sFields

    End Function

    ''' <summary>
    ''' Builds "Field: Title = value" lines for the error text in Update; a field whose Value is
    ''' Nothing throws on ToString and is left out by the empty Catch.
    ''' </summary>
    Private Function DumpCurrentItem() As String
        Dim sWrite As String = ""
        Dim tFieldType As SPFieldType = SPFieldType.Invalid
        For Each sField As Field In FieldsCollection
            Try
                tFieldType = GetFieldType(sField)
                sWrite = sWrite & "Field: " & sField.Title & " = " & sField.Value.ToString & vbCrLf
            Catch ex As Exception

            End Try
        Next
        Return sWrite
    End Function

    ''' <summary>
    ''' Writes the fields to the server. In add state it first creates the target: a new list item,
    ''' placed in the folder named by mDocLibDestFileName if any, or an uploaded library file. Then
    ''' it copies each writable field with a conversion by type and calls SPListItem.Update. It
    ''' returns 0, or the error number of the first failure.
    ''' </summary>
    Public Function Update(Optional ByVal UpdateDocument As Boolean = False) As Integer
        ResetError()
        Dim ofield As Field
        Dim TargetColumnType As SPFieldType = SPFieldType.Invalid
        Dim spLookup As Microsoft.SharePoint.SPFieldLookup
        ' The culture name at entry is restored at the end of a successful update.
        Dim StartingCulture As String = My.Application.Culture.Name
        Dim FolderSPRelativeUrl As Microsoft.SharePoint.SPFolder
        'Create Single Document "added datarow"

        If mAddNewState Then
            ' This first pass creates only ordinary list items; library files are created by the
            ' upload in the next Select.
            Select Case BaseType
                Case SPBaseType.DocumentLibrary 'Upload a file to Document Library
                Case Else
                    FolderSPRelativeUrl = Nothing
                    ' The folder path is created level by level when missing, and the new item is
                    ' then added inside it through its server-relative URL.
                    If mDocLibDestFileName <> "" Then FolderSPRelativeUrl = _CreateFolder(_SPList, mDocLibDestFileName)
                    If FolderSPRelativeUrl IsNot Nothing Then
                        _SPListItem = _SPListItemCollection.Add(FolderSPRelativeUrl.ServerRelativeUrl, SPFileSystemObjectType.File)
                    Else
                        _SPListItem = _SPListItemCollection.Add
                    End If

                    ' Ordinary list items take no file content, so any bytes from AddNew are
                    ' dropped.
                    mDocLibBinary = Nothing

            End Select


            Select Case BaseType
                Case SPBaseType.DocumentLibrary 'Upload a file to Document Library
                    Try
                        If mDocLibDestFileName <> "" Then
                            ' InStrRev returns the position of the last '/', and any non-zero
                            ' position counts as True. For "Sub/A/x.docx" it is 6, so the folder
                            ' "Sub/A" is created and the file goes inside it; a name without '/'
                            ' goes to the root folder.
                            If InStrRev(mDocLibDestFileName, "/") Then 'dest folder specified must be created
                                _CreateFolder(_SPList, Mid(mDocLibDestFileName, 1, InStrRev(mDocLibDestFileName, "/") - 1))
                            End If
                        End If
                        ' The OverWrite flag given to AddNew decides whether a file already at that
                        ' URL is replaced. The URL is relative to the web and lies below the
                        ' library's root folder.
                        _SPListItem = _SPList.ParentWeb.Files.Add(_SPList.RootFolder.Url & "/" & mDocLibDestFileName, mDocLibBinary, mOverWriteExistingDocument).Item
                        mDocLibBinary = Nothing
                    Catch ex As Exception
                        ' A failed upload leaves add state and drops the bytes, so a retry needs a
                        ' new AddNew.
                        mAddNewState = False
                        mDocLibBinary = Nothing
                        SetError(ex, [Err].Number, "List.Update List.ParentWeb.Files.Add", [Err].Description & " File=" & mDocLibSourceFileName)
                        Return [Err].Number
                    End Try
                Case Else
                    'Nothing required let's continue
            End Select

        End If
        'while all the fundamental fields into target table
        For Each ofield In FieldsCollection

            Try

                ' Read-only columns such as ID or Created are never written.
                If Not ofield._SPField.ReadOnlyField Then
                    TargetColumnType = GetFieldType(ofield)
                    ' A blank field takes the column's schema default; when that is Nothing too,
                    ' the check below skips it. Nothing without a default and DBNull thus leave
                    ' the stored value unchanged.
                    If ofield.Value Is Nothing Then ofield.Value = ofield._SPField.DefaultValue
                    If ofield.Value IsNot DBNull.Value And ofield.Value IsNot Nothing Then

                        Select Case TargetColumnType

                            Case SPFieldType.AllDayEvent
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Attachments
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Boolean
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Calculated
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.Choice
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Computed
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.ContentTypeId
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Counter
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.CrossProjectLink
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Currency
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.DateTime
                                ' CDate converts text by the current culture, so a field holding a
                                ' date string becomes a DateTime before it reaches SharePoint.
                                _SPListItem.Item(ofield.InternalName) = CDate(ofield.Value)

                            Case SPFieldType.[Error]
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.File
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.GridChoice
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Guid
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Integer
                                ' Val reads the leading number with '.' as the decimal separator
                                ' and CInt rounds half to even: "7.6" gives 8, "12abc" gives 12
                                ' and "abc" gives 0.
                                _SPListItem.Item(ofield.InternalName) = CInt(Val(ofield.Value))

                            Case SPFieldType.Invalid
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            ' A single lookup is stored as its ID, which is what GetCurrentItem
                            ' puts into Value; multi-value lookups are not written by this method.
                            Case SPFieldType.Lookup
                                spLookup = ofield._SPField
                                If Not spLookup.AllowMultipleValues Then
                                    _SPListItem.Item(ofield.InternalName) = CInt(Val(ofield.Value))
                                End If
                            Case SPFieldType.MaxItems
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.ModStat
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.MultiChoice
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Note
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Number
                                ' Val stops at the first character it cannot read as part of a
                                ' number, so "3.25" gives 3.25 but "1,5" gives 1.
                                _SPListItem.Item(ofield.InternalName) = Val(ofield.Value)

                            Case SPFieldType.PageSeparator
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.Recurrence
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.Text
                                ' Text is HTML-encoded before storing; GetCurrentItem decodes Text
                                ' values when it reads them, so a value read and written back
                                ' keeps its text.
                                _SPListItem.Item(ofield.InternalName) = SPHttpUtility.HtmlEncodeAllowSimpleTextFormatting(CStr(ofield.Value))

                            Case SPFieldType.ThreadIndex
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.Threading
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                            Case SPFieldType.URL
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.User
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.WorkflowStatus
                                _SPListItem.Item(ofield.InternalName) = ofield.Value
                            Case SPFieldType.WorkflowEventType
                                _SPListItem.Item(ofield.InternalName) = ofield.Value

                        End Select
                    End If
                End If
            Catch ex As Exception
                ' The first field that fails ends the update: add state is cleared and later
                ' fields are not assigned, and the item is not saved.
                mAddNewState = False
                SetError(ex, [Err].Number, "List.Update Assign field(" & ofield.InternalName & ") value=" & ofield.Value, [Err].Description)
                Return [Err].Number
            End Try
        Next

        Try


            ' Nothing reaches the server before this call; all the assignments above only change
            ' the item in memory.
            _SPListItem.Update()
            ' A new list item is the last of the collection: it becomes the current item, and the
            ' fields read it back, its new ID included.
            If mAddNewState And BaseType <> SPBaseType.DocumentLibrary Then
                ' This relies on SPListItemCollection.Add having appended the item to the loaded
                ' collection.
                mCurrentItem = _SPListItemCollection.Count
                GetCurrentItem()
            End If

            ' An existing library item may also have its content replaced by mDocLibBinary, set
            ' through DocLibBinary; a new file already got its content from the upload.
            If UpdateDocument And BaseType = SPBaseType.DocumentLibrary And Not mAddNewState Then
                ' UpdateDocument returns an error number, so any non-zero value counts as True and
                ' ends the update with ErrorCode from BaseClass.
                If Me.UpdateDocument(mDocLibBinary) Then
                    mAddNewState = False
                    Return ErrorCode
                End If
            End If
            mAddNewState = False

        Catch ex As Exception
            SetError(ex, [Err].Number, "List.Update SPListItem.Update - Dump: " & vbCrLf & DumpCurrentItem(), [Err].Description)

            mAddNewState = False
            Return Err.Number
        End Try

        My.Application.ChangeCulture(StartingCulture)


        Return 0

    End Function
    Private Function GetByteArrayAsStream(ByVal ByteArray() As Byte) As System.IO.Stream
        Return New System.IO.MemoryStream(ByteArray)
    End Function
    ''' <summary>
    ''' Reads the stream into a new array and closes the stream it was given.
    ''' </summary>
    Private Function GetStreamAsByteArray(stream As System.IO.Stream) As Byte()
        Dim streamLength As Integer = Convert.ToInt32(stream.Length)
        Dim fileData(streamLength) As Byte

        stream.Read(fileData, 0, streamLength)
        stream.Close()
        Return fileData
    End Function
    ''' <summary>
    ''' Cleans a library path in place: the text is trimmed and URL-decoded, then each run of
    ''' reserved characters, a leading or trailing dot and each run of ".." are replaced by one
    ''' replacement character. '/' is kept, so folder parts survive. True means the result is not
    ''' empty.
    ''' </summary>
    Private Function GetValidLibDestFile(ByRef path As String, Optional ByVal replacementChar As Char = "_"c) As Boolean

        Dim reservedCharsRegEx As New Text.RegularExpressions.Regex("^\.|[\x00-\x1F,\x7B-\x9F,"",#,%,&,*,:,<,>,?,\\]+|(\.\.)+|\.$", _
             Text.RegularExpressions.RegexOptions.Compiled)

        If path Is Nothing Then Return False

        ' Decoding comes first, so "%23" becomes '#' and is then replaced, and '+' becomes a
        ' space: "A+B.docx" gives "A B.docx".
        path = reservedCharsRegEx.Replace( _
            HttpUtility.UrlDecode(path.Trim()), replacementChar.ToString())

        ' Past 128 characters the cut string goes through GetValidFileOrFolderName, whose pattern
        ' also replaces '/'.
        If path.Length > 128 Then
            path = path.Substring(0, 128)
            Return GetValidFileOrFolderName(path, replacementChar)
        Else
            Return path.Length > 0
        End If

    End Function
    ''' <summary>
    ''' Same cleaning as GetValidLibDestFile, but '/' is also replaced, so it suits a single file or
    ''' folder name: "A:B" becomes "A_B".
    ''' </summary>
    Private Function GetValidFileOrFolderName(ByRef path As String, Optional ByVal replacementChar As Char = "_"c) As Boolean

        Dim reservedCharsRegEx As New Text.RegularExpressions.Regex("^\.|[\x00-\x1F,\x7B-\x9F,"",#,%,&,*,/,:,<,>,?,\\]+|(\.\.)+|\.$", _
             Text.RegularExpressions.RegexOptions.Compiled)

        If path Is Nothing Then Return False

        path = reservedCharsRegEx.Replace( _
            HttpUtility.UrlDecode(path.Trim()), replacementChar.ToString())

        If path.Length > 128 Then
            path = path.Substring(0, 128)
            ' The second call always returns: decoding and replacing never make the string longer,
            ' so a string already cut to 128 characters stays within the limit.
            Return GetValidFileOrFolderName(path, replacementChar)
        Else
            Return path.Length > 0
        End If

    End Function
    Public Sub Undo()
        ' In add state no item exists yet (Update creates it), so the add state is left. Then the
        ' current item is reloaded, discarding changes made to the field values.
        mAddNewState = False
        ' With no current item there is nothing to reload, and the fields keep the blank values
        ' AddNew gave them.
        If mCurrentItem <> 0 Then
            GetCurrentItem()
        End If
    End Sub

    ''' <summary>
    ''' Public wrapper over _CreateFolder that defaults to this list and turns an exception into a
    ''' recorded error and a Nothing result.
    ''' </summary>
    Public Function CreateFolder(ByVal FolderUrl As String, Optional ByVal SPList As SPList = Nothing) As Microsoft.SharePoint.SPFolder
        ResetError()
        If SPList Is Nothing Then SPList = _SPList
        Try
            Return _CreateFolder(SPList, FolderUrl)
        Catch ex As Exception
            SetError(ex, [Err].Number, "List.CreateFolder", [Err].Description)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the folder at folderUrl below the list's root folder, creating each missing level;
    ''' an empty path returns the root folder itself. For "A/B/C" where only A exists, A is found,
    ''' then A/B and A/B/C are created, and A/B/C is returned.
    ''' </summary>
    Private Function _CreateFolder(ByVal targetList As SPList, ByVal folderUrl As String) As Microsoft.SharePoint.SPFolder
        ResetError()
        Dim folder As SPFolder
        If String.IsNullOrEmpty(folderUrl) Then
            Return targetList.RootFolder
        End If

        folder = targetList.ParentWeb.GetFolder(targetList.RootFolder.Url & "/" & folderUrl)

        If Not folder.Exists Then
            ' Folder creation is switched on for the list and saved at once, before any folder
            ' item is added.
            If Not targetList.EnableFolderCreation Then
                targetList.EnableFolderCreation = True
                targetList.Update()
            End If

            Dim folderPaths() As String = folderUrl.Trim("/"c).Split("/"c)
            Dim folderToCreate As String = String.Empty
            Dim createdItem As SPListItem
            For i As Integer = 0 To folderPaths.Length - 1
                ' The array element is passed ByRef, so each path part is cleaned in place before
                ' it is joined; "A:B/C" creates "A_B" and then "A_B/C".
                GetValidFileOrFolderName(folderPaths(i))
                folderToCreate &= "/" & folderPaths(i)
                folder = targetList.ParentWeb.GetFolder(targetList.RootFolder.Url & folderToCreate)
                If (Not folder.Exists) Then
                    ' The path so far, without its outer slashes, is passed as the name of the new
                    ' folder item, and the item must be saved before its Folder is used.
                    createdItem = targetList.Items.Add(String.Empty, SPFileSystemObjectType.Folder, folderToCreate.Trim("/"c))
                    createdItem.Update()
                    folder = createdItem.Folder
                End If
            Next
        End If

        If folder Is Nothing Then
            Throw New SPException(String.Format("The folder '{0}' could not be found.", folderUrl))
        End If

        Return folder
    End Function
    ''' <summary>
    ''' A known type passes through unchanged. For Invalid both branches return Text, so every
    ''' caller treats such a field as text and never reaches its own Invalid case.
    ''' </summary>
    Private Function GetFieldType(ByVal Field As Field) As SPFieldType
        If Field.Type = SPFieldType.Invalid Then 'CAML querying didn't return such value let's build the type by schema
            Select Case Field._SPField.FieldTypeDefinition.BaseRenderingTypeName.ToUpper
                Case "TEXT"
                    Return SPFieldType.Text
                Case Else
                    Return SPFieldType.Text
            End Select
        Else
            Return Field.Type
        End If
    End Function
    ''' <summary>
    ''' Writes back the table cached by the last GetDataTable.
    ''' </summary>
    Public Function UpdateFromDataTable() As Integer
        Return UpdateFromDataTable(DataTable)
    End Function

    ''' <summary>
    ''' Applies the row changes of a table shaped like the one GetDataTable builds, whose columns
    ''' are field internal names and which holds an ID column. Added rows become new list items,
    ''' Modified and Deleted rows are matched to items by their original ID, and Unchanged or
    ''' Detached rows are skipped. AcceptChanges runs only when every row succeeds.
    ''' </summary>
    Public Function UpdateFromDataTable(ByVal DataTable As DataTable) As Integer
        ResetError()
        If Information.IsNothing(DataTable) Then Return 0

        Dim fieldName As String
        Dim fieldValue
        Dim ID As Integer

        Dim notyet As Boolean
        Dim drow As DataRow

        Dim spLookup As SPFieldLookup

        fieldName = ""
        notyet = False
        ID = 0

        If _SPListItemCollection Is Nothing Then
            notyet = True
        Else
            notyet = False
        End If

        For Each drow In DataTable.Rows
            Select Case drow.RowState
                Case DataRowState.Added
                Case DataRowState.Unchanged
                Case DataRowState.Detached
                Case Else
                    ID = 0
                    ' The Original version is needed because a Deleted row has no Current values
                    ' and reading them would throw; for a Modified row it is the ID the item had
                    ' when loaded.
                    If drow("ID", DataRowVersion.Original) IsNot DBNull.Value Then 'original ID (primary key) contains the original counter
                        ID = drow("ID", DataRowVersion.Original)
                    End If
                    If notyet Then
                        ' Comparing an Integer with Nothing compares it with 0, so a row without
                        ' an original ID looks nothing up.
                        If ID <> Nothing Then
                            _SPListItem = GetItemByIDCAML(ID)
                        End If
                    Else
                        If ID <> Nothing Then
                            _SPListItem = GetItemByIDCAML(ID)
                        End If
                    End If
            End Select

            Try

                Select Case drow.RowState
                    Case DataRowState.Added
                        Select Case BaseType
                            ' New rows for a document library create nothing, since a file needs
                            ' content that a row does not carry.
                            Case SPBaseType.DocumentLibrary 'Upload a file to Document Library
                                Exit Select
                            Case Else
                                ' AddNew blanks the fields and sets add state; the new item is
                                ' then appended to the loaded collection, so a collection must be
                                ' loaded, which GetDataTable with DisposeSPListItemCollection does
                                ' not leave.
                                AddNew()
                                _SPListItem = _SPListItemCollection.Add()
                                For Each el As Field In FieldsCollection
                                    fieldName = el.InternalName
                                    ' Reading by internal name matches the column names
                                    ' GetDataTable gives, so a table missing a field's column
                                    ' throws and ends the write.
                                    fieldValue = drow.Item(fieldName)

                                    If Not el._SPField.ReadOnlyField Then
                                        If Not fieldValue Is DBNull.Value Then
                                            Select Case GetFieldType(el)

                                                Case SPFieldType.DateTime
                                                    ' Values are written by field ID. Unlike Update,
                                                    ' Text is not HTML-encoded here and Number values
                                                    ' are passed without Val, so the column's own type
                                                    ' must already fit.
                                                    _SPListItem.Item(el.ID) = CDate(fieldValue)
                                                    Exit Select
                                                Case SPFieldType.Lookup
                                                    spLookup = el._SPField
                                                    If Not spLookup.AllowMultipleValues Then
                                                        _SPListItem.Item(el.ID) = CInt(Val(fieldValue))
                                                    End If
                                                    Exit Select

                                                Case Else
                                                    _SPListItem.Item(el.ID) = fieldValue
                                                    Exit Select
                                            End Select
                                        End If
                                    End If


                                Next
                                _SPListItem.Update()
                                mAddNewState = False
                        End Select

                    Case DataRowState.Deleted
                        _SPListItem.Delete()

                    ' Modified rows are written to the item found by GetItemByIDCAML above; when
                    ' nothing matches, _SPListItem is Nothing and the write throws into the Catch.
                    Case DataRowState.Modified
                        If ID <> Nothing Then
                            For Each el As Field In FieldsCollection
                                fieldName = el.InternalName
                                fieldValue = drow.Item(fieldName)

                                If Not el._SPField.ReadOnlyField Then
                                    If Not fieldValue Is DBNull.Value Then
                                        Select Case GetFieldType(el)
                                            Case SPFieldType.DateTime
                                                _SPListItem.Item(el.ID) = CDate(fieldValue)
                                                Exit Select

                                            Case SPFieldType.Lookup
                                                spLookup = el._SPField

                                                If Not spLookup.AllowMultipleValues Then
                                                    _SPListItem.Item(el.ID) = CInt(Val(fieldValue))
                                                End If

                                            Case Else
                                                _SPListItem.Item(el.ID) = fieldValue
                                                Exit Select
                                        End Select

                                    End If
                                End If
                            Next
                            ' physical update list item
                            _SPListItem.Update()
                        End If

                    Case DataRowState.Detached
                    Case DataRowState.Unchanged
                End Select
            Catch ex As Exception
                SetError(ex, [Err].Number, "List.UpdateFromDataTable", [Err].Description)
                Return [Err].Number
            End Try


        Next

        ' Marks every row Unchanged, so calling again writes nothing until the table is edited.
        DataTable.AcceptChanges()
        Return 0
    End Function
    ''' <summary>
    ''' Maps a field to the DataColumn type GetDataTable gives it; unlisted types stay String.
    ''' Lookup and User map to Int32 because the main column holds the item or user ID, Currency and
    ''' Number map to Decimal.
    ''' </summary>
    Private Function GetSystemTypeFromSPField(ByVal Field As Field) As System.Type
        Dim myType As System.Type = System.Type.GetType("System.String")

        Select Case GetFieldType(Field)
            Case SPFieldType.AllDayEvent
            Case SPFieldType.Attachments
            Case SPFieldType.Boolean
                myType = System.Type.GetType("System.Boolean")
            Case SPFieldType.Calculated
            Case SPFieldType.Choice
            Case SPFieldType.Computed
            Case SPFieldType.ContentTypeId
            Case SPFieldType.Counter
                myType = System.Type.GetType("System.Int32")
            Case SPFieldType.CrossProjectLink
            Case SPFieldType.Currency
                myType = System.Type.GetType("System.Decimal")
            Case SPFieldType.DateTime
                myType = System.Type.GetType("System.DateTime")
            Case SPFieldType.[Error]
            Case SPFieldType.File
            Case SPFieldType.GridChoice
            Case SPFieldType.Guid
            Case SPFieldType.Integer
                myType = System.Type.GetType("System.Int32")
            Case SPFieldType.Invalid
            Case SPFieldType.Lookup
                myType = System.Type.GetType("System.Int32")

            Case SPFieldType.MaxItems
            Case SPFieldType.ModStat
            Case SPFieldType.MultiChoice
            Case SPFieldType.Note
            Case SPFieldType.Number
                myType = System.Type.GetType("System.Decimal")
            Case SPFieldType.PageSeparator
            Case SPFieldType.Recurrence
            Case SPFieldType.Text
            Case SPFieldType.ThreadIndex
            Case SPFieldType.Threading
            Case SPFieldType.URL
            Case SPFieldType.User
                myType = System.Type.GetType("System.Int32")

            Case SPFieldType.WorkflowStatus

            Case SPFieldType.WorkflowEventType

        End Select
        Return myType


    End Function
    Private Function GetSPFieldSize(ByVal Field As Field) As Integer
        Select Case GetFieldType(Field)
            Case SPFieldType.AllDayEvent
            Case SPFieldType.Attachments
            Case SPFieldType.Boolean
            Case SPFieldType.Calculated
            Case SPFieldType.Choice
            Case SPFieldType.Computed
            Case SPFieldType.ContentTypeId
            Case SPFieldType.Counter
            Case SPFieldType.CrossProjectLink
            Case SPFieldType.Currency
            Case SPFieldType.DateTime
            Case SPFieldType.[Error]
            Case SPFieldType.File
            Case SPFieldType.GridChoice
            Case SPFieldType.Guid
            Case SPFieldType.Integer
            Case SPFieldType.Invalid
            Case SPFieldType.Lookup
            Case SPFieldType.MaxItems
            Case SPFieldType.ModStat
            Case SPFieldType.MultiChoice
            Case SPFieldType.Note
            Case SPFieldType.Number
            Case SPFieldType.PageSeparator
            Case SPFieldType.Recurrence
            Case SPFieldType.Text
            Case SPFieldType.ThreadIndex
            Case SPFieldType.Threading
            Case SPFieldType.URL
            Case SPFieldType.User
            Case SPFieldType.WorkflowStatus
            Case SPFieldType.WorkflowEventType
        End Select
    End Function

    ''' <summary>
    ''' Builds a table over all fields, unpaged and without the distinct step.
    ''' </summary>
    Public Function GetDataTable(Optional ByVal DisposeSPListItemCollection As Boolean = False) As DataTable
        Return GetDataTable(False, DisposeSPListItemCollection, False, Nothing)
    End Function
    ''' <summary>
    ''' The result holds only the named columns, each distinct combination once, as
    ''' DataView.ToTable(True, Fields) builds it.
    ''' </summary>
    Public Function GetDataTableDistinct(ParamArray Fields() As String) As DataTable
        Return GetDataTable(False, False, True, Fields)
    End Function

    ''' <summary>
    ''' Raised after each page is added. A handler that sets Cancel to True stops a paged read
    ''' before the next page; in an unpaged read the flag has no effect.
    ''' </summary>
    Public Event DataTableLoaded(ByRef Cancel As Boolean)
    Private mGetDataTableCancel As Boolean = False
    Private mDistinct As Boolean = False
    ''' <summary>
    ''' Builds one column per field from the bound SPField, then reads the items into rows through
    ''' GetDataTableReadData. The table always starts empty and is also kept in the DataTable
    ''' member.
    ''' </summary>
    Public Function GetDataTable(ByVal Paged As Boolean, ByVal DisposeSPlistItemCollection As Boolean, ByVal Distinct As Boolean, ParamArray Fields() As String) As DataTable
        Dim MyField As Field

        Dim FieldInternalName As String

        ResetError()
        'based on columns read from gridview build dstable
        DataTable = New DataTable
        Dim dView As DataView

        DataTable.TableName = ListName
        DataTable.Columns.Clear()

        For Each MyField In FieldsCollection

            FieldInternalName = MyField.InternalName
            Dim MyColumn As New DataColumn
            Dim ActualSPField As Microsoft.SharePoint.SPField = MyField._SPField

            Try


                MyColumn.ColumnName = FieldInternalName
                MyColumn.DataType = GetSystemTypeFromSPField(MyField)

                MyColumn.Caption = MyField.Title

                Select Case (MyField.Type)
                    Case SPFieldType.Text, SPFieldType.Note
                        ' Text and Note columns get the schema MaxLength; -1 from GetMaxLenght
                        ' means no limit on the DataColumn.
                        MyColumn.MaxLength = MyField.MaxLenght
                End Select

                DataTable.Columns.Add(MyColumn)


                ' The extra columns are untyped DataColumns and so hold strings; for multi-value
                ' fields they hold comma-separated lists.
                If IncludeLookUpValuesInDataTable Then 'Add field.$LookupId field.$LookupValue
                    Select Case (MyField.Type)
                        Case SPFieldType.Lookup
                            Dim MyColumn1 As New DataColumn(FieldInternalName & "$ID")
                            DataTable.Columns.Add(MyColumn1)
                            Dim MyColumn2 As New DataColumn(FieldInternalName & "$")
                            DataTable.Columns.Add(MyColumn2)
                        Case SPFieldType.User
                            Dim MyColumn2 As New DataColumn(FieldInternalName & "$ID")
                            DataTable.Columns.Add(MyColumn2)
                            Dim MyColumn3 As New DataColumn(FieldInternalName & "$")
                            DataTable.Columns.Add(MyColumn3)
                            Dim MyColumn4 As New DataColumn(FieldInternalName & "$LOGINNAME")
                            DataTable.Columns.Add(MyColumn4)
                    End Select
                End If

            Catch ex As Exception

                ' A field that fails here is recorded and the loop goes on with the next field.
                SetError(ex, [Err].Number, "List.GetDataTable", [Err].Description)
                MyColumn.MaxLength = -1

            End Try
        Next
        ' GetDataTableReadData takes no parameters and reads these members instead, so they must
        ' be set before the call and are reset to defaults afterwards.
        mPaged = Paged
        mDistinct = Distinct
        mDisposeSPlistItemCollection = DisposeSPlistItemCollection
        mDistinctFields = Fields

        GetDataTableReadData()

        If Distinct And Not Fields Is Nothing Then
            dView = New DataView(DataTable)
            ' The distinct table replaces the member, so UpdateFromDataTable() afterwards works on
            ' the reduced table.
            DataTable = dView.ToTable(True, Fields)
        End If

        ' Dropping the collection frees it, but then ItemsCount, the Move methods and
        ' UpdateFromDataTable for added rows have no collection to use.
        If DisposeSPlistItemCollection Then _SPListItemCollection = Nothing
        mPaged = False
        mDistinctFields = Nothing
        mDistinct = False
        mDisposeSPlistItemCollection = False
        Return DataTable

    End Function
    ''' <summary>
    ''' Runs the query built by CreateQuery and appends rows to DataTable, once for an unpaged read
    ''' or page by page for a paged one.
    ''' </summary>
    Private Sub GetDataTableReadData()
        CreateQuery()
        mCurrentPage = 0
        mGetDataTableCancel = False

        Try

            ' The Recursive scope returns items from subfolders as well as from the root folder.
            _SPQuery.ViewAttributes = "Scope=""Recursive"""
            _SPQuery.RowLimit = RowLimit
            _SPListItemCollection = _SPList.GetItems(_SPQuery)

            Select Case mPaged
                Case False
                    _SPListItemCollection = _SPList.GetItems(_SPQuery)
                    mItemsCount = _SPListItemCollection.Count
                    mCurrentPage = 1
                    If Me.ItemsCount > 0 Then 'ItemCount applies the query.ListItemCollectionPosition
                        GetDataTableSetField()
                    End If
                    RaiseEvent DataTableLoaded(mGetDataTableCancel)
                ' The paged case. Each pass reads one page of at most RowLimit items and appends it
                ' to the same DataTable. 1,200 items with RowLimit 500 give pages of 500, 500 and
                ' 200, and three DataTableLoaded events.
                Case True
                    Do
                        _SPListItemCollection = _SPList.GetItems(_SPQuery)
                        mItemsCount = _SPListItemCollection.Count
                        mCurrentPage += 1
                        If Me.ItemsCount > 0 Then 'ItemCount applies the query.ListItemCollectionPosition
                            GetDataTableSetField()
                        End If
                        RaiseEvent DataTableLoaded(mGetDataTableCancel)
                        ' Cancelling stops here, before the position of the next page is taken, so
                        ' no more pages are read.
                        If mGetDataTableCancel Then Exit Do
                        _SPQuery.ListItemCollectionPosition = _SPListItemCollection.ListItemCollectionPosition
                    Loop Until (_SPQuery.ListItemCollectionPosition Is Nothing)
                Case Else
            End Select

            ' After a paged read this is the item count of the last page only.
            mItemsCount = _SPListItemCollection.Count


        Catch ex As Exception
            SetError(ex, 2, "List.GetDataTableReadData", "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row per item of the current collection, that is of one page. A column is only set
    ''' when the item's value is not Nothing, and special handling applies to Calculated, Lookup and
    ''' User values.
    ''' </summary>
    Private Sub GetDataTableSetField()
        Dim FieldInternalName As String
        Dim MyField As Field

        Dim LookupValue As String = ""
        Dim LookupId As String = ""
        Dim LoginName As String = ""

        Dim lookupvalueObj As Microsoft.SharePoint.SPFieldLookupValue
        Dim lookupvalueCollObj As Microsoft.SharePoint.SPFieldLookupValueCollection
        Dim uservalueObj As Microsoft.SharePoint.SPFieldUserValue
        Dim uservalueCollObj As Microsoft.SharePoint.SPFieldUserValueCollection
        Dim uservalueUserObj As Microsoft.SharePoint.SPUser
        Dim objvalue
        Dim msTemp As String = ""
        Dim msTempColon As String = ""
        Dim NumberFormat As System.Globalization.NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim iColonPos As Integer = 0
        Dim oSPListItem As Microsoft.SharePoint.SPListItem = Nothing


        For Each oSPListItem In _SPListItemCollection

            Dim myrow As DataRow = DataTable.NewRow
            For Each MyField In FieldsCollection

                ' Values are read by internal name here, while GetCurrentItem reads them by Title.
                objvalue = oSPListItem(MyField.InternalName)

                FieldInternalName = MyField.InternalName
                iColonPos = 0
                msTemp = ""
                msTempColon = ""

                ' This reads as (objvalue Is Nothing) = False. Only non-null values are
                ' copied, so an empty server value leaves the column DBNull.
                If objvalue Is Nothing = False Then
                    Select Case GetFieldType(MyField)
                        Case SPFieldType.AllDayEvent
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Attachments
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Boolean
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Calculated
                            ' Calculated values arrive as "type;#value". For "float;#12.5",
                            ' iColonPos is 5, the prefix is "float" and Substring(7) is "12.5",
                            ' which becomes the Double 12.5; a "datetime" prefix becomes a
                            ' DateTime, other prefixes keep the text, and a value without ';'
                            ' leaves the column DBNull.
                            msTemp = objvalue.ToString
                            iColonPos = msTemp.IndexOf(";")
                            If iColonPos > 0 Then
                                msTempColon = msTemp.Substring(0, iColonPos)
                                objvalue = msTemp.Substring(iColonPos + 2)

                                Select Case msTempColon
                                    Case "float"
                                        Select Case NumberFormat.NumberDecimalSeparator
                                            Case ","
                                                'SPFieldCalculated number float is with colon "." but DataColumn doesn't like that
                                                objvalue = Replace(objvalue, ".", ",")
                                            Case Else
                                        End Select
                                        objvalue = Convert.ToDouble(objvalue)
                                    Case "datetime"
                                        objvalue = Convert.ToDateTime(objvalue)
                                End Select
                                myrow.Item(FieldInternalName) = objvalue
                            End If

                        Case SPFieldType.Choice
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Computed
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.ContentTypeId
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Counter
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.CrossProjectLink
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Currency
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.DateTime
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.[Error]
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.File
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.GridChoice
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.Guid
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Integer
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.Invalid
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Lookup
                            ' "5;#Alpha" puts 5 in the main column; a value with no ';' at a
                            ' position above 0 leaves it DBNull.
                            msTemp = objvalue.ToString
                            iColonPos = msTemp.IndexOf(";")
                            If iColonPos > 0 Then
                                myrow.Item(FieldInternalName) = Int32.Parse(msTemp.Substring(0, iColonPos))
                            End If
                            If IncludeLookUpValuesInDataTable Then
                                LookupValue = ""
                                LookupId = ""
                                Select Case objvalue.GetType.FullName
                                    Case "System.String"
                                        ' For "5;#Alpha" the text column gets "Alpha" and the ID
                                        ' column "5"; a collection gives comma-joined lists such
                                        ' as "Alpha,Beta" and "5,7".
                                        LookupValue = msTemp.Substring(iColonPos + 2)
                                        LookupId = myrow.Item(FieldInternalName)
                                    Case "Microsoft.SharePoint.SPFieldLookupValueCollection"
                                        lookupvalueCollObj = objvalue
                                        For Each lookupvalueObj In lookupvalueCollObj
                                            LookupValue &= lookupvalueObj.LookupValue.ToString & ","
                                            LookupId &= lookupvalueObj.LookupId.ToString & ","
                                        Next
                                        If Len(LookupValue) > 0 Then LookupValue = Mid(LookupValue, 1, Len(LookupValue) - 1)
                                        If Len(LookupId) > 1 Then LookupId = Mid(LookupId, 1, Len(LookupId) - 1)
                                    Case Else
                                End Select
                                myrow.Item(FieldInternalName & "$") = LookupValue
                                myrow.Item(FieldInternalName & "$ID") = LookupId
                            End If

                        Case SPFieldType.MaxItems
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.ModStat
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.MultiChoice
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.Note
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.Number
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.PageSeparator
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.Recurrence
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Text
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.ThreadIndex
                            myrow.Item(FieldInternalName) = objvalue
                        Case SPFieldType.Threading
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.URL
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.User
                            msTemp = objvalue.ToString
                            iColonPos = msTemp.IndexOf(";")
                            If iColonPos > 0 Then
                                myrow.Item(FieldInternalName) = Int32.Parse(msTemp.Substring(0, iColonPos))
                            End If
                            If IncludeLookUpValuesInDataTable Then
                                LookupValue = ""
                                LookupId = ""
                                LoginName = ""
                                Select Case objvalue.GetType.FullName
                                    Case "System.String"
                                        LookupValue = msTemp.Substring(iColonPos + 2)
                                        LookupId = myrow.Item(FieldInternalName)
                                        ' The login name of a single user is looked up by ID in
                                        ' the AllUsers of the web of the list that owns the field.
                                        uservalueUserObj = MyField._List._SPWeb.AllUsers.GetByID(CInt(Val(LookupId)))
                                        LoginName = uservalueUserObj.LoginName
                                    Case "Microsoft.SharePoint.SPFieldUserValueCollection"
                                        uservalueCollObj = objvalue
                                        For Each uservalueObj In uservalueCollObj
                                            LookupValue &= uservalueObj.LookupValue.ToString & ","
                                            LookupId &= uservalueObj.LookupId.ToString & ","
                                            ' Entries with no resolved SPUser add nothing to
                                            ' LoginName, so the login list can be shorter than the
                                            ' ID list.
                                            If uservalueObj.User IsNot Nothing Then
                                                LoginName &= uservalueObj.User.LoginName & ","
                                            End If
                                        Next
                                        If Len(LookupValue) > 0 Then LookupValue = Mid(LookupValue, 1, Len(LookupValue) - 1)
                                        If Len(LookupId) > 1 Then LookupId = Mid(LookupId, 1, Len(LookupId) - 1)
                                        If Len(LoginName) > 1 Then LoginName = Mid(LoginName, 1, Len(LoginName) - 1)

                                    Case Else
                                End Select
                                myrow.Item(FieldInternalName & "$") = LookupValue
                                myrow.Item(FieldInternalName & "$ID") = LookupId
                                myrow.Item(FieldInternalName & "$LoginName") = LoginName
                            End If
                        Case SPFieldType.WorkflowStatus
                            myrow.Item(FieldInternalName) = objvalue

                        Case SPFieldType.WorkflowEventType
                            myrow.Item(FieldInternalName) = objvalue

                    End Select
                End If

            Next
            DataTable.Rows.Add(myrow)
            ' Accepting after each row leaves every loaded row Unchanged, so only later edits show
            ' up as Added, Modified or Deleted for UpdateFromDataTable.
            DataTable.AcceptChanges()

        Next
    End Sub

    Public Sub WriteFormControls()
        WriteFormControls(False)
    End Sub
    ''' <summary>
    ''' Pushes each field's value into every bound control by setting the named property through
    ''' CallByName. With empty True, Nothing is converted and written instead, and since the
    ''' converted value is stored back into the field as well, the fields are blanked too.
    ''' </summary>
    Public Sub WriteFormControls(ByVal empty As Boolean)
        Dim objControl As BoundControl
        Dim outcontrolvalue
        For Each BoundField As Field In FieldsCollection
            For Each objControl In BoundField.BoundControls
                If Not objControl.Control Is Nothing Then
                    If Not empty Then
                        outcontrolvalue = BoundField.Value
                    Else
                        outcontrolvalue = Nothing
                    End If
                    Try
                        Select Case GetFieldType(BoundField)
                            Case SPFieldType.AllDayEvent
                            Case SPFieldType.Attachments
                            Case SPFieldType.Boolean
                                ' Convert.ToBoolean turns Nothing into False, so an empty form
                                ' shows an unchecked box.
                                outcontrolvalue = Convert.ToBoolean(outcontrolvalue)
                            Case SPFieldType.Calculated
                            Case SPFieldType.Choice
                            Case SPFieldType.Computed
                            Case SPFieldType.ContentTypeId
                            Case SPFieldType.Counter
                                If IsNumeric(outcontrolvalue) Then outcontrolvalue = Convert.ToInt32(outcontrolvalue)
                            Case SPFieldType.CrossProjectLink
                            Case SPFieldType.Currency
                                If IsNumeric(outcontrolvalue) Then outcontrolvalue = Convert.ToDecimal(outcontrolvalue)
                            Case SPFieldType.DateTime
                                If IsDate(outcontrolvalue) Then
                                    outcontrolvalue = CDate(outcontrolvalue)
                                Else
                                    ' A value that is not a date, Nothing included, becomes an
                                    ' empty string so that a text control shows blank.
                                    outcontrolvalue = ""
                                End If
                            Case SPFieldType.[Error]
                            Case SPFieldType.File
                            Case SPFieldType.GridChoice
                            Case SPFieldType.Guid
                            Case SPFieldType.Integer
                                If IsNumeric(outcontrolvalue) Then
                                    outcontrolvalue = Convert.ToInt32(outcontrolvalue)
                                Else
                                    outcontrolvalue = ""
                                End If
                            Case SPFieldType.Invalid
                            Case SPFieldType.Lookup
                            Case SPFieldType.MaxItems
                            Case SPFieldType.ModStat
                            Case SPFieldType.MultiChoice
                            Case SPFieldType.Note
                            Case SPFieldType.Number
                                If IsNumeric(outcontrolvalue) Then outcontrolvalue = Convert.ToDecimal(outcontrolvalue)
                            Case SPFieldType.PageSeparator
                            Case SPFieldType.Recurrence
                            Case SPFieldType.Text
                            Case SPFieldType.ThreadIndex
                            Case SPFieldType.Threading
                            Case SPFieldType.URL
                            Case SPFieldType.User

                            Case SPFieldType.WorkflowStatus
                            Case SPFieldType.WorkflowEventType
                        End Select
                        BoundField.Value = outcontrolvalue
                        CallByName(objControl.Control, objControl.PropertyName, CallType.Set, BoundField.Value)
                    Catch ex As Exception
                        ' A control that rejects its value is recorded and the loop goes on with
                        ' the next control.
                        SetError(ex, [Err].Number, "List.WriteFormControls", [Err].Description)
                    End Try
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads each bound control's named property back into its field, skipping read-only fields,
    ''' then converts the text by field type. When several controls are bound to one field, the last
    ''' one read wins.
    ''' </summary>
    Public Sub ReadFormControls()
        Dim objControl As BoundControl
        For Each BoundField As Field In FieldsCollection
            If Not BoundField._SPField.ReadOnlyField Then
                For Each objControl In BoundField.BoundControls
                    If Not objControl.Control Is Nothing Then
                        Try
                            BoundField.Value = CallByName(objControl.Control, objControl.PropertyName, CallType.Get)
                        Catch ex As Exception
                            ' After a failed read the conversion below still runs on the value the
                            ' field already had.
                            SetError(ex, [Err].Number, "List.ReadFormControls ControlName='" & objControl.Control.Name & "' Property='" & objControl.PropertyName, [Err].Description)
                        End Try
                        Select Case GetFieldType(BoundField)
                            Case SPFieldType.AllDayEvent
                            Case SPFieldType.Attachments
                            Case SPFieldType.Boolean
                                BoundField.Value = Convert.ToBoolean(BoundField.Value)
                            Case SPFieldType.Calculated
                            Case SPFieldType.Choice
                            Case SPFieldType.Computed
                            Case SPFieldType.ContentTypeId
                            Case SPFieldType.Counter
                                If IsNumeric(BoundField.Value) Then
                                    BoundField.Value = Convert.ToInt32(BoundField.Value)
                                Else
                                    ' Text that is not numeric becomes 0, so a blank numeric box
                                    ' writes 0 rather than leaving the column empty; "12.5" in a
                                    ' Currency box becomes 12.5D, parsed by the current culture.
                                    BoundField.Value = 0
                                End If
                            Case SPFieldType.CrossProjectLink
                            Case SPFieldType.Currency
                                If IsNumeric(BoundField.Value) Then
                                    BoundField.Value = Convert.ToDecimal(BoundField.Value)
                                Else
                                    BoundField.Value = 0
                                End If
                            Case SPFieldType.DateTime
                                If IsDate(BoundField.Value) Then
                                    BoundField.Value = CDate(BoundField.Value)
                                Else
                                    ' A value that is not a date becomes the Integer 0, not a
                                    ' DateTime.
                                    BoundField.Value = 0
                                End If
                            Case SPFieldType.[Error]
                            Case SPFieldType.File
                            Case SPFieldType.GridChoice
                            Case SPFieldType.Guid
                            Case SPFieldType.Integer
                                If IsNumeric(BoundField.Value) Then
                                    BoundField.Value = Convert.ToInt32(BoundField.Value)
                                Else
                                    BoundField.Value = 0
                                End If
                            Case SPFieldType.Invalid
                            Case SPFieldType.Lookup
                            Case SPFieldType.MaxItems
                            Case SPFieldType.ModStat
                            Case SPFieldType.MultiChoice
                            Case SPFieldType.Note
                            Case SPFieldType.Number
                                If IsNumeric(BoundField.Value) Then
                                    BoundField.Value = Convert.ToDecimal(BoundField.Value)
                                Else
                                    BoundField.Value = 0
                                End If
                            Case SPFieldType.PageSeparator
                            Case SPFieldType.Recurrence
                            Case SPFieldType.Text
                            Case SPFieldType.ThreadIndex
                            Case SPFieldType.Threading
                            Case SPFieldType.URL
                            Case SPFieldType.User
                            Case SPFieldType.WorkflowStatus
                            Case SPFieldType.WorkflowEventType
                        End Select
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Opens the list from its full URL. With PrivateContext the site and web are opened from the
    ''' URL and owned by this instance; without it _SPWeb must already be set by the caller.
    ''' </summary>
    Public Function InitByListUrl(ByVal ListUrl As String, Optional ByVal PrivateContext As Boolean = True) As Integer
        'deve impostare scope
        ResetError()
        Try
            If PrivateContext Then
                _SPSite = New SPSite(ListUrl)
                _SPWeb = _SPSite.OpenWeb()
            End If
            ' Only a site and web opened here are this instance's to dispose.
            mPrivateSPWeb = PrivateContext
            mPrivateSPSite = PrivateContext
            _SPList = _SPWeb.GetList(ListUrl)
            BaseType = _SPList.BaseType
            _SPWeb.AllowUnsafeUpdates = True

            GetFields(Me)
            GetSPFields()

        Catch ex As Exception
            SetError(Nothing, 1, "List.InitByUrl", "ListUrl = " & ListUrl)
            Return [Err].Number
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Needs _SPSite set by the caller; it opens the named web below that site, which this instance
    ''' then owns and disposes, while the site stays the caller's.
    ''' </summary>
    Public Function Init(ByVal SPWeb As String) As Integer
        'deve impostare scope
        ResetError()

        If ListName.Trim = "" Then
            SetError(Nothing, 1, "List.Init", "No ListName specified")
            Return 1
        End If

        Try
            Me.SPSite = _SPSite.Url
            Me.SPWeb = SPWeb
            _SPRootWeb = _SPSite.RootWeb
            _SPWeb = _SPSite.OpenWeb(SPWeb)
            mPrivateSPWeb = True
            mPrivateSPSite = False
            _SPList = _SPWeb.Lists(ListName)
            BaseType = _SPList.BaseType
            _SPWeb.AllowUnsafeUpdates = True

            GetFields(Me)
            GetSPFields()

        Catch ex As Exception
            SetError(ex, [Err].Number, "List.Init", [Err].Description)
            Return [Err].Number
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Opens both site and web from the names given; this instance owns both and Dispose releases
    ''' them. Failure returns 2.
    ''' </summary>
    Public Function Init(ByVal SPSite As String, ByVal SPWeb As String) As Integer
        'deve impostare scope
        ResetError()

        If ListName.Trim = "" Then
            SetError(Nothing, 1, "List.Init", "No ListName specified")
            Return 1
        End If

        Try
            Me.SPSite = SPSite
            Me.SPWeb = SPWeb
            _SPSite = New Microsoft.SharePoint.SPSite(SPSite)
            mPrivateSPSite = True
            _SPRootWeb = _SPSite.RootWeb
            _SPWeb = _SPSite.OpenWeb(SPWeb)
            mPrivateSPWeb = True
            _SPList = _SPWeb.Lists(ListName)
            BaseType = _SPList.BaseType
            _SPWeb.AllowUnsafeUpdates = True

            GetFields(Me)
            GetSPFields()

        Catch ex As Exception
            SetError(ex, [Err].Number, "List.Init", [Err].Description)
            Return 2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Needs _SPWeb set by the caller and takes the site from it; neither is disposed by this
    ''' instance. A blank or unknown ListName fails in the lookup and is recorded with error 2.
    ''' </summary>
    Public Function Init() As Integer
        'deve impostare scope
        ResetError()
        mPrivateSPWeb = False
        mPrivateSPSite = False
        Try
            _SPSite = _SPWeb.Site
            _SPList = _SPWeb.Lists(ListName)
            BaseType = _SPList.BaseType
            _SPWeb.AllowUnsafeUpdates = True
            mPrivateSPWeb = False
            mPrivateSPSite = False

            GetFields(Me)
            GetSPFields()
        Catch ex As Exception
            SetError(ex, 2, "List.Init", "ListName " & ListName.Trim & " not found on SPWeb " & _SPWeb.Name)
            Return [Err].Number
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Same as LoadAll without paging.
    ''' </summary>
    Public Function Query(Optional ByVal CAMLQueryString As String = Nothing) As Integer
        Return LoadAll(CAMLQueryString)
    End Function
    Public Event ItemsLoaded()
    ''' <summary>
    ''' Loads items and positions on the first one. The CAMLQueryString argument applies to this
    ''' load only, unlike the property of that name. Paged loads raise ItemsLoaded once per page,
    ''' and only the last page stays loaded when the loop ends.
    ''' </summary>
    Public Function LoadAll(Optional ByVal CAMLQueryString As String = Nothing, Optional ByVal Paged As Boolean = False) As Integer
        'after SPList is defined create a cAML string for
        'target table and use it to select the item(s)

        ResetError()
        mCurrentPage = 0
        mCurrentItem = 0
        CreateQuery()
        ' VB compares strings with Nothing as with an empty string, so an empty argument also
        ' keeps the query CreateQuery built.
        If CAMLQueryString <> Nothing Then _SPQuery.Query = CAMLQueryString

        Try

            _SPQuery.ViewAttributes = "Scope=""Recursive"""
            _SPQuery.RowLimit = RowLimit
            _SPListItemCollection = _SPList.GetItems(_SPQuery)

            Select Case Paged
                Case True
                    ' Each pass replaces the collection with the next page of at most RowLimit
                    ' items; a handler of ItemsLoaded must read the page before the next pass. The
                    ' position of the last page is Nothing, which ends the loop.
                    Do
                        _SPListItemCollection = _SPList.GetItems(_SPQuery)
                        mItemsCount = _SPListItemCollection.Count
                        mCurrentPage += 1
                        RaiseEvent ItemsLoaded()
                        _SPQuery.ListItemCollectionPosition = _SPListItemCollection.ListItemCollectionPosition
                    Loop Until (_SPQuery.ListItemCollectionPosition Is Nothing)
                Case Else
                    _SPListItemCollection = _SPList.GetItems(_SPQuery)
                    mCurrentPage = 1
                    RaiseEvent ItemsLoaded()
            End Select
            mItemsCount = _SPListItemCollection.Count

        Catch ex As Exception
            SetError(ex, 2, "List.LoadAll", "CAMLQueryString = " & _SPQuery.Query)
            Return [Err].Number
        End Try
        ' The result of MoveFirst, usually 0, is the result of the load.
        Return MoveFirst()

    End Function
    ''' <summary>
    ''' The default filter matches every item, since each item has an ID.
    ''' </summary>
    Private Sub CreateQuery()

        'after SPList is defined create a cAML string for
        'target table and use it to select the item(s)
        Dim csCAML As String = "<Where><IsNotNull><FieldRef Name='ID' /></IsNotNull></Where>"

        ' Any loaded collection and previous query are discarded, so paging starts again from the
        ' first page. A query set through CAMLQueryString is kept in mCAMLQueryString.
        _SPListItemCollection = Nothing
        _SPQuery = Nothing
        _SPQuery = New SPQuery
        Dim oWhereFields As WhereFields = Nothing

        ' The content type filter is only added when a content type is set and the list allows
        ' content types.
        If mContentType <> "" And _SPList.AllowContentTypes Then
            If mContentTypeField IsNot Nothing Then
                oWhereFields = New WhereFields
                oWhereFields.Add(mContentTypeField, ComparisionOperator.Equals, mContentType, LogicOperator.AND)
                oWhereFields.LogicOperator = LogicOperator.AND 'global logic is AND. Fields inside group are IN/OR
                ' Put first, the group holds for the whole query, since each later group nests
                ' inside the one before.
                CType(mCAMLQuery.WhereFieldsGroup, IList).Insert(0, oWhereFields)
            End If
        End If

        ' An empty string counts as Nothing here, so setting CAMLQueryString to "" returns to the
        ' builder.
        If mCAMLQueryString = Nothing Then
            _SPQuery.Query = mCAMLQuery.BuildCAMLQueryString()
        Else
            _SPQuery.Query = mCAMLQueryString
        End If
        ' The content type group serves this query only, so the next one does not add it twice.
        If oWhereFields IsNot Nothing Then mCAMLQuery.WhereFieldsGroup.RemoveAt(0)

        ' An empty builder result falls back to the all-items filter.
        If _SPQuery.Query = "" Then
            _SPQuery.Query = csCAML
        End If

    End Sub

    ''' <summary>
    ''' With no items the position stays 0 and the fields keep their values; otherwise item 1 is
    ''' loaded. The error number of GetCurrentItem is returned.
    ''' </summary>
    Public Function MoveFirst() As Integer
        'retireve the first item of list collection
        'affinchè oSPListItem sia la first dobbiamo iniziaizare iCurrentItem a 0
        Dim iErr As Integer = 0
        mCurrentItem = 0
        If ItemsCount = 0 Then
            mCurrentItem = 0
            Return iErr
        End If
        mCurrentItem = 1
        iErr = GetCurrentItem()
        Return iErr
    End Function
    Public Function MoveLast() As Integer
        'retireve last list item
        Dim iErr As Integer = 0
        If ItemsCount = 0 Then Return iErr
        mCurrentItem = ItemsCount


        iErr = GetCurrentItem()
        Return iErr
    End Function
    ''' <summary>
    ''' At the last item the position does not move and the same item is reloaded, so the caller
    ''' tells the end from CurrentItem = ItemsCount: with 3 items and CurrentItem 3, MoveNext stays
    ''' on 3.
    ''' </summary>
    Public Function MoveNext() As Integer
        'retireve the next item of list collection
        'ed avanza iCurrentItem
        Dim iErr As Integer = 0
        If ItemsCount = 0 Then Return iErr

        If mCurrentItem < ItemsCount Then
            mCurrentItem += 1
        End If

        iErr = GetCurrentItem()
        Return iErr
    End Function
    ''' <summary>
    ''' From item 1 the position drops to 0, where GetCurrentItem changes nothing, so 0 works as a
    ''' before-first marker; at 0 nothing happens.
    ''' </summary>
    Public Function MovePrevious() As Integer
        'retireve the previous item of list collection
        'ed indietreggia iCurrentItem
        Dim iErr As Integer = 0
        If ItemsCount = 0 Then Return iErr

        If mCurrentItem > 0 Then
            mCurrentItem -= 1
            iErr = GetCurrentItem()
        End If

        Return iErr

    End Function

    ''' <summary>
    ''' Blank fields make Update fall back to the column defaults.
    ''' </summary>
    Private Sub BlankFields()
        If Not FieldsCollection Is Nothing Then
            For Each el As Field In FieldsCollection
                el.CompleteValue = Nothing
                el.Value = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Grants one user a role on one item. assignedTo has the "id;#name" form, so "7;#Name" gives
    ''' user 7; without ';' Substring gets length -1 and throws to the caller. The function has no
    ''' Return, so it yields 0.
    ''' </summary>
    Public Function SetItemLevelPermissions(ByVal setSPWeb As SPWeb, ByVal setListItem As SPListItem, ByVal setRoleType As SPRoleType, ByVal assignedTo As String) As Integer
        ResetError()
        Dim userID As Integer
        Dim iPosition As Integer = assignedTo.IndexOf(";")
        userID = Int32.Parse(assignedTo.Substring(0, iPosition))
        Dim assignToUser As SPUser = setSPWeb.SiteUsers.GetByID(userID)
        Dim managerRoleDefinition As SPRoleDefinition = setSPWeb.RoleDefinitions.GetByType(setRoleType)
        Dim roleAssignment As New SPRoleAssignment(assignToUser.LoginName, assignToUser.Email, assignToUser.Name, assignToUser.Notes)

        If setListItem.HasUniqueRoleAssignments = False Then
            ' True copies the inherited assignments onto the item, so existing users keep their
            ' access when inheritance is broken.
            setListItem.BreakRoleInheritance(True)
        End If

        roleAssignment.RoleDefinitionBindings.Add(managerRoleDefinition)
        setListItem.RoleAssignments.Add(roleAssignment)

    End Function
    Public Function RemoveItemLevelPermissions(ByVal setSPWeb As SPWeb, ByVal setListItem As SPListItem, ByVal RemoveAllExcept As String) As Integer
        ResetError()
        ' RemoveAllExcept has the "id;#name" form of assignedTo above, so "12;#Name" keeps user 12.
        Dim keepUser As SPUser = setSPWeb.SiteUsers.GetByID(Int32.Parse(RemoveAllExcept.Substring(0, RemoveAllExcept.IndexOf(";"))))

        If setListItem.HasUniqueRoleAssignments = False Then
            setListItem.BreakRoleInheritance(True)
        End If

        ' Going backwards keeps the indexes still to visit valid while assignments are removed.
        For i As Integer = setListItem.RoleAssignments.Count - 1 To 0 Step -1
            If setListItem.RoleAssignments(i).Member.LoginName <> keepUser.LoginName Then
                setListItem.RoleAssignments.Remove(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Copies the item at mCurrentItem into the fields: CompleteValue keeps the raw SharePoint
    ''' value and Value the converted one. With a collection loaded the item is taken from it at
    ''' index mCurrentItem - 1; without one, _SPListItem as set by GetItemByID is used.
    ''' </summary>
    Public Function GetCurrentItem() As Integer

        ResetError()
        Dim MyField As Field

        Dim LookupValue As String = ""

        Dim lookupvalueObj As Microsoft.SharePoint.SPFieldLookupValue
        Dim lookupvalueCollObj As Microsoft.SharePoint.SPFieldLookupValueCollection
        Dim uservalueObj As Microsoft.SharePoint.SPFieldUserValue
        Dim uservalueCollObj As Microsoft.SharePoint.SPFieldUserValueCollection
        Dim objvalue
        Dim msTemp As String = ""
        Dim msTempColon As String = ""
        Dim NumberFormat As System.Globalization.NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim TargetColumnType As SPFieldType
        Dim iColonPos As Integer = 0
        If mCurrentItem = 0 Then
            GetCurrentItem = 0
            Exit Function
        End If

        If Not _SPListItemCollection Is Nothing Then
            _SPListItem = _SPListItemCollection(mCurrentItem - 1)
        End If

        For Each MyField In FieldsCollection
            objvalue = Nothing
            Try
                ' Values are read by Title; the first field that cannot be read stops the loop
                ' with error 1, and the later fields keep their old values.
                objvalue = _SPListItem(MyField.Title)
            Catch ex As Exception
                SetError(ex, 1, "List.GetCurrentItem", "The Field " & MyField.InternalName & " is not part of List definition.")
                Return Err.Number
            End Try
            MyField.CompleteValue = objvalue
            MyField.Value = objvalue
            If objvalue Is Nothing Then
                ' An empty lookup or user gives an empty lookup text.
                MyField.mLookupValue = ""
                MyField.LookupValues.Clear()
            End If

            iColonPos = 0
            msTemp = ""
            msTempColon = ""
            TargetColumnType = GetFieldType(MyField)

            If objvalue Is Nothing = False Then
                Select Case TargetColumnType
                    Case SPFieldType.AllDayEvent
                    Case SPFieldType.Attachments
                    Case SPFieldType.Boolean
                    Case SPFieldType.Calculated
                        ' Same "type;#value" split as in GetDataTableSetField, but the converted
                        ' value goes into Value while CompleteValue keeps the raw text.
                        msTemp = objvalue.ToString
                        iColonPos = msTemp.IndexOf(";")
                        If iColonPos > 0 Then
                            msTempColon = msTemp.Substring(0, iColonPos)
                            objvalue = msTemp.Substring(iColonPos + 2)

                            Select Case msTempColon
                                Case "float"
                                    Select Case NumberFormat.NumberDecimalSeparator
                                        Case ","
                                            'SPFieldCalculated number float is with colon "." but DataColumn doesn't like that
                                            objvalue = Replace(objvalue, ".", ",")
                                        Case Else
                                    End Select
                                    objvalue = Convert.ToDouble(objvalue)
                                Case "datetime"
                                    objvalue = Convert.ToDateTime(objvalue)
                            End Select
                            MyField.Value = objvalue
                        End If

                    Case SPFieldType.Choice
                    Case SPFieldType.Computed
                    Case SPFieldType.ContentTypeId
                    Case SPFieldType.Counter
                    Case SPFieldType.CrossProjectLink
                    Case SPFieldType.Currency
                    Case SPFieldType.DateTime
                    Case SPFieldType.[Error]
                    Case SPFieldType.File
                    Case SPFieldType.GridChoice
                    Case SPFieldType.Guid
                    Case SPFieldType.Integer
                    Case SPFieldType.Invalid
                    Case SPFieldType.Lookup
                        If objvalue Is Nothing = False Then
                            LookupValue = ""
                            Select Case _SPListItem(MyField.InternalName).GetType.FullName
                                Case "System.String"
                                    ' "5;#Alpha" gives Value 5 and the lookup text "Alpha", the
                                    ' same ID that Update writes back for single lookups.
                                    lookupvalueObj = New SPFieldLookupValue(CStr(_SPListItem(MyField.InternalName)))
                                    MyField.Value = lookupvalueObj.LookupId
                                    LookupValue = lookupvalueObj.LookupValue
                                Case "Microsoft.SharePoint.SPFieldLookupValueCollection"
                                    ' For multi-value lookups Value keeps the collection itself,
                                    ' LoadLookupValues fills the field's list and the texts are
                                    ' comma-joined.
                                    lookupvalueCollObj = objvalue
                                    MyField.LoadLookupValues(_SPListItem(MyField.InternalName))
                                    For Each lookupvalueObj In lookupvalueCollObj
                                        LookupValue &= lookupvalueObj.LookupValue.ToString & ","
                                    Next
                                    If Len(LookupValue) > 0 Then LookupValue = Mid(LookupValue, 1, Len(LookupValue) - 1)
                                Case Else
                            End Select
                            MyField.mLookupValue = LookupValue
                        End If
                    Case SPFieldType.MaxItems
                    Case SPFieldType.ModStat
                    Case SPFieldType.MultiChoice
                    Case SPFieldType.Note
                    Case SPFieldType.Number
                    Case SPFieldType.PageSeparator
                    Case SPFieldType.Recurrence
                    Case SPFieldType.Text
                        ' Decodes the HTML encoding that Update applies to Text values.
                        MyField.Value = SPHttpUtility.HtmlDecode(objvalue.ToString)

                    Case SPFieldType.ThreadIndex
                    Case SPFieldType.Threading
                    Case SPFieldType.URL
                    Case SPFieldType.User
                        If objvalue Is Nothing = False Then
                            LookupValue = ""
                            Select Case _SPListItem(MyField.InternalName).GetType.FullName
                                Case "System.String"
                                    ' A single user gives the user ID as Value and the display
                                    ' name as lookup text; a user collection keeps the collection
                                    ' as Value.
                                    uservalueObj = New SPFieldUserValue(_SPWeb, CStr(_SPListItem(MyField.InternalName)))
                                    MyField.Value = uservalueObj.LookupId
                                    LookupValue = uservalueObj.LookupValue
                                Case "Microsoft.SharePoint.SPFieldUserValueCollection"
                                    uservalueCollObj = objvalue
                                    For Each uservalueObj In uservalueCollObj
                                        LookupValue &= uservalueObj.LookupValue.ToString & ","
                                    Next
                                    If Len(LookupValue) > 0 Then LookupValue = Mid(LookupValue, 1, Len(LookupValue) - 1)
                                Case Else
                            End Select
                            MyField.mLookupValue = LookupValue
                        End If

                    Case SPFieldType.WorkflowStatus
                    Case SPFieldType.WorkflowEventType
                End Select
            End If
        Next
        GetCurrentItem = 0

    End Function

    ''' <summary>
    ''' Binds each Field to the list column with its declared InternalName and copies ID, name,
    ''' title, type and MaxLength from the server. The first field that is not found stops the
    ''' binding, so the later fields stay unbound, and its error number is returned.
    ''' </summary>
    Private Function GetSPFields() As Integer
        Dim MyField As Field


        ResetError()
        For Each MyField In Me.FieldsCollection

            Try
                With MyField
                    ._SPField = _SPList.Fields.GetFieldByInternalName(MyField.InternalName)
                    .ID = ._SPField.Id
                    .InternalName = ._SPField.InternalName.ToString
                    .Title = ._SPField.Title.ToString
                    .Type = ._SPField.Type
                    .TypeAsString = ._SPField.TypeAsString
                    .MaxLenght = GetMaxLenght(._SPField)
                End With
            Catch ex As Exception
                SetError(ex, [Err].Number, "List.GetSPFields. ListName='" & ListName & "' Field='" & MyField.Title & "'", [Err].Description)

                Return [Err].Number
            End Try

        Next
        With mContentTypeField
            ' Without content types the field stays empty, and CreateQuery adds no content type
            ' filter in that case anyway.
            If _SPList.AllowContentTypes Then
                .Type = _SPList.Fields("Content Type").Type
                .Title = _SPList.Fields("Content Type").Title
                .InternalName = _SPList.Fields("Content Type").InternalName
                .TypeAsString = _SPList.Fields("Content Type").TypeAsString
                ._SPField = _SPList.Fields("Content Type")
            End If
        End With

        Return 0
    End Function

    ''' <summary>
    ''' Fills FieldsCollection with the Field-typed members of Me as chosen by InterfaceMode and
    ''' links each to this list; the ClassObj argument is not read. Type names are compared
    ''' upper-cased, so any type named Field matches.
    ''' </summary>
    Private Function GetFields(ByVal ClassObj As Object) As Integer

        Dim oField As Field

        ResetError()
        Me.FieldsCollection = New Fields

        Select Case InterfaceMode
            Case InterfaceModeEnum.Property
                mRefPropertiesInfo = rGetProperties(Me)
                For Each mRefPropertyInfo In mRefPropertiesInfo
                    If UCase(mRefPropertyInfo.PropertyType.Name) = "FIELD" Then
                        ' The member must already hold a Field instance; CallByName returns its
                        ' current value, which is added as it is.
                        oField = CallByName(Me, mRefPropertyInfo.Name, CallType.Get)
                        oField._List = Me
                        Me.FieldsCollection.Add(oField)

                        mFieldsList = mFieldsList & oField.InternalName & ","
                    End If
                Next
            Case InterfaceModeEnum.Private, InterfaceModeEnum.Public
                mRefFieldsInfo = rGetFields(Me)
                For Each mRefFieldInfo In mRefFieldsInfo
                    If UCase(mRefFieldInfo.FieldType.Name) = "FIELD" Then

                        Select Case InterfaceMode
                            Case InterfaceModeEnum.Private
                                ' Private mode reads the member by reflection, including
                                ' non-public ones. Public mode uses CallByName, which goes through
                                ' late binding.
                                Dim myFInfo As System.Reflection.FieldInfo = Me.GetType().GetField(mRefFieldInfo.Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)

                                oField = myFInfo.GetValue(Me)
                                oField._List = Me
                                Me.FieldsCollection.Add(oField)
                            Case Else
                                oField = CallByName(Me, mRefFieldInfo.Name, CallType.Get)
                                oField._List = Me
                                Me.FieldsCollection.Add(oField)
                        End Select


                        mFieldsList = mFieldsList & oField.InternalName & ","
                    End If
                Next
        End Select

        GetFields = 0

        ' Drops the trailing comma; with no Field members the length passed to Mid is -1, which
        ' throws, and the Init overload that called it records the error.
        mFieldsList = Mid(mFieldsList, 1, Len(mFieldsList) - 1)

    End Function

    Private Function rGetMembers(ByVal ClassObj As Object) As System.Reflection.FieldInfo()
        Dim l() As System.Reflection.MemberInfo

        Dim t As System.Type = ClassObj.GetType()
        l = t.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)

        Return l


    End Function

    ''' <summary>
    ''' GetFields with these flags returns public and non-public, instance and static fields of the
    ''' runtime type; private fields declared in base classes are not included, which is standard
    ''' reflection behavior.
    ''' </summary>
    Private Function rGetFields(ByVal ClassObj As Object) As System.Reflection.FieldInfo()
        Dim l() As System.Reflection.FieldInfo

        Dim t As System.Type = ClassObj.GetType()
        l = t.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)

        Return l


    End Function

    ''' <summary>
    ''' Same flags as rGetFields, applied to properties, for Property mode in GetFields.
    ''' </summary>
    Private Function rGetProperties(ByVal ClassObj As Object) As System.Reflection.PropertyInfo()
        Dim l() As System.Reflection.PropertyInfo

        Dim t As System.Type = ClassObj.GetType()
        l = t.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        Return l


    End Function
    ''' <summary>
    ''' Returns the short name of the runtime type, without its namespace.
    ''' </summary>
    Private Function GetClassName(ByVal ClassObj As Object) As String
        Dim t As Type = ClassObj.GetType()
        Return t.Name

    End Function

End Class
