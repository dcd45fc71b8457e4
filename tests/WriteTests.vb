''' <summary>
''' The writes of SharepointDAL (items, documents, folders, permissions, form binding and
''' Web): each write is made through the library and seen by a later, separate read.
''' The store is shared by the whole test run, so every test writes only items, documents, folders
''' and lists of its own (titles that begin with a fresh tag) and deletes its items in Finally.
''' </summary>
Public Class WriteTests
    ''' <summary>
    ''' Every List.Init and Web.OpenWeb in these tests points at this one site, so all tests read
    ''' and write the same lists and rely on their tags to keep their rows apart.
    ''' </summary>
    Private Const SiteUrl As String = "http://sharepoint.example"

    ''' <summary>
    ''' Maps the list the item tests write to; Items and Seed depend on its Title and Number fields,
    ''' and the field for the String column is named _String so that it is not the String type
    ''' keyword.
    ''' </summary>
    Private Class TestList
        Inherits SharepointDAL.List
        ''' <summary>
        ''' The Counter column, compared before and after an update to prove that the same item was
        ''' changed and not a new one added.
        ''' </summary>
        Public ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter)
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Number As New SharepointDAL.Field("Number", "Number", SharepointDAL.SPFieldType.Number)
        Public _String As New SharepointDAL.Field("String", "String", SharepointDAL.SPFieldType.Text)
        Public DateTime As New SharepointDAL.Field("DateTime", "DateTime", SharepointDAL.SPFieldType.DateTime)
        Public Sub New()
            ' Set in the constructor because every test calls Init right after New, so the name
            ' must already be in place.
            ListName = "TestList"
        End Sub
    End Class

    ''' <summary>
    ''' Maps the document library with only Title; documents are found by Title and their content is
    ''' read through the DocLib members.
    ''' </summary>
    Private Class SharedDocuments
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Sub New()
            ListName = "Shared Documents"
        End Sub
    End Class

    ''' <summary>
    ''' Maps the list used for user, lookup and form tests: Owner takes a numeric user ID (the tests
    ''' set 7 and 9) and reads back a display text in LookupValue, Site is a single lookup and
    ''' Offices a multi-value lookup with LookupValues.
    ''' </summary>
    Private Class Projects
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Active As New SharepointDAL.Field("Active", "Active", SharepointDAL.SPFieldType.Boolean)
        Public Budget As New SharepointDAL.Field("Budget", "Budget", SharepointDAL.SPFieldType.Number)
        Public ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter)
        Public Owner As New SharepointDAL.Field("Owner", "Owner", SharepointDAL.SPFieldType.User)
        Public Site As New SharepointDAL.Field("Site", "Site", SharepointDAL.SPFieldType.Lookup)
        Public Offices As New SharepointDAL.Field("Offices", "Offices", SharepointDAL.SPFieldType.Lookup)
        Public Sub New()
            ListName = "Projects"
        End Sub
    End Class

    ''' <summary>
    ''' For lists created during a test by Web.CreateList, whose tag name is only known at run time.
    ''' </summary>
    Private Class NewList
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Sub New(ByVal Name As String)
            ListName = Name
        End Sub
    End Class

    ''' <summary>
    ''' Gives "WT" plus the first 10 of the 32 hex digits of a new GUID, a 12-character prefix;
    ''' titles begin with it, so a BeginsWith query sees only the calling test's rows.
    ''' </summary>
    Private Shared Function NewTag() As String
        Return "WT" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' TitleCAML("Eq", "Website") gives "&lt;Where&gt;&lt;Eq&gt;&lt;FieldRef
    ''' Name='Title'/&gt;&lt;Value Type='Text'&gt;Website&lt;/Value&gt;&lt;/Eq&gt;&lt;/Where&gt;",
    ''' the form Query takes.
    ''' </summary>
    Private Shared Function TitleCAML(ByVal Op As String, ByVal Title As String) As String
        Return "<Where>" & TitleCondition(Op, Title) & "</Where>"
    End Function
    ''' <summary>
    ''' The title goes into the XML as it is; callers pass tags and plain titles, and the test whose
    ''' value holds &amp; and &lt; builds its condition through WhereFields instead.
    ''' </summary>
    Private Shared Function TitleCondition(ByVal Op As String, ByVal Title As String) As String
        Return "<" & Op & "><FieldRef Name='Title'/><Value Type='Text'>" & Title & "</Value></" & Op & ">"
    End Function

    ''' <summary>A new TestList loaded with the items whose Title begins with tag.</summary>
    Private Shared Function Mine(ByVal Tag As String) As TestList
        ' A new instance each time, so every read is a separate load from the store; a nonzero
        ' code from Init or Query fails the test at once.
        Dim t As New TestList
        Assert.Equal(0, t.Init(SiteUrl, ""))
        ' BeginsWith on the tag matches every title a test gives, such as "tag 1", "tag new" or
        ' "tag bare".
        Assert.Equal(0, t.Query(TitleCAML("BeginsWith", Tag)))
        Return t
    End Function

    ''' <summary>Adds one item per number (Title "tag n") and returns them loaded anew.</summary>
    Private Shared Function Seed(ByVal Tag As String, ByVal ParamArray Numbers() As Integer) As TestList
        ' Loaded first so that AddNew works on a bound list; each number gives its own AddNew and
        ' Update. Seed(tag, 1, 2, 3) saves "tag 1", "tag 2" and "tag 3" with Number 1, 2 and 3.
        Dim t As TestList = Mine(Tag)
        For Each n As Integer In Numbers
            t.AddNew()
            t.Title.Value = Tag & " " & n
            t.Number.Value = n
            ' The loaded item thus carries "seed" in String, which lets a later test see whether
            ' AddNew copies it into the new item.
            t._String.Value = "seed"
            Assert.Equal(0, t.Update())
        Next
        ' Reloaded so that the caller gets the saved items with their IDs, and the current item is
        ' the first.
        Return Mine(Tag)
    End Function

    ''' <summary>"Title=Number" of every loaded item, in order.</summary>
    Private Shared Function Items(ByVal t As TestList) As String()
        ' MoveFirst, then MoveNext only from the second pass on, so all ItemsCount items are read
        ' without skipping the first; with no items the array is empty. An item with no Number
        ' gives "Title=".
        Dim result As New List(Of String)
        t.MoveFirst()
        For i As Integer = 1 To t.ItemsCount
            If i > 1 Then t.MoveNext()
            result.Add(t.Title.Value & "=" & t.Number.Value)
        Next
        Return result.ToArray()
    End Function

    ''' <summary>A new Projects loaded with the items whose Title begins with tag.</summary>
    Private Shared Function MyProjects(ByVal Tag As String) As Projects
        ' Same as Mine, for the Projects list.
        Dim p As New Projects
        Assert.Equal(0, p.Init(SiteUrl, ""))
        Assert.Equal(0, p.Query(TitleCAML("BeginsWith", Tag)))
        Return p
    End Function

    ''' <summary>
    ''' Eq on the exact title, because documents are matched by Title and not by file name; copies
    ''' keep the title, so one call finds them all.
    ''' </summary>
    Private Shared Function Docs(ByVal Title As String) As SharedDocuments
        Dim d As New SharedDocuments
        Assert.Equal(0, d.Init(SiteUrl, ""))
        Assert.Equal(0, d.Query(TitleCAML("Eq", Title)))
        Return d
    End Function

    ''' <summary>
    ''' This overload and the next turn document content into text and back, so contents can be
    ''' compared as strings.
    ''' </summary>
    Private Shared Function Utf8(ByVal Bytes() As Byte) As String
        Return System.Text.Encoding.UTF8.GetString(Bytes)
    End Function
    Private Shared Function Utf8(ByVal Text As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(Text)
    End Function

    ' AddNew + values + Update, then Update of the current item; a new query sees both.
    <Fact>
    Public Sub AddNewAndUpdateOfCurrentItem_AreReadBackByANewQuery()
        ' Made before Try so that Finally can delete by the same tag even when an assertion fails.
        Dim tag As String = NewTag()
        Try
            Dim t As TestList = Mine(tag)
            Assert.Equal(0, t.ItemsCount)
            t.AddNew()
            t.Title.Value = tag & " new"
            t.Number.Value = 123456
            ' Holds <, & and a quote, to check that such text comes back unchanged.
            t._String.Value = "x < y & ""z"""
            Assert.Equal(0, t.Update())

            Dim r As TestList = Mine(tag)
            Assert.Equal({tag & " new=123456"}, Items(r))
            Assert.Equal("x < y & ""z""", r._String.Value)
            ' No AddNew here, so Update writes the current, and only, loaded item.
            r.Number.Value = 654321
            Assert.Equal(0, r.Update())

            Dim again As TestList = Mine(tag)
            Assert.Equal({tag & " new=654321"}, Items(again))
            ' An equal ID shows the second Update changed the item rather than adding one.
            Assert.Equal(r.ID.Value, again.ID.Value)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' AddNew after a load starts blank, so only the values set are saved; after Update the
    ' fields hold the new item, its ID included.
    <Fact>
    Public Sub AddNewAfterALoad_SavesOnlyItsOwnValues_AndUpdateReadsTheNewItemBack()
        Dim tag As String = NewTag()
        Try
            ' After Seed the current item is "tag 5" with String "seed"; the next AddNew must not
            ' carry that over.
            Dim t As TestList = Seed(tag, 5)
            t.AddNew()
            t.Title.Value = tag & " bare"
            Assert.Equal(0, t.Update())
            Assert.Equal(tag & " bare", t.Title.Value)

            Dim r As TestList = Mine(tag)
            ' The bare item has no Number, so it reads "tag bare=" after "tag 5=5".
            Assert.Equal({tag & " 5=5", tag & " bare="}, Items(r))
            ' Null and not "seed" shows AddNew started from blank fields.
            Assert.Null(r._String.Value)
            ' The ID filled into t by Update matches the ID of the stored item.
            Assert.Equal(r.ID.Value, t.ID.Value)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' AddNew(folder) creates the folder chain and saves the item there; a later AddNew() is at the root.
    <Fact>
    Public Sub AddNewWithFolder_SavesTheItemInThatFolder()
        Dim tag As String = NewTag()
        Try
            Dim t As TestList = Mine(tag)
            ' The path is relative to the list root; the folders tag and tag/sub are both created.
            t.AddNew(tag & "/sub")
            t.Title.Value = tag & " 1"
            t.Number.Value = 1
            Assert.Equal(0, t.Update())
            ' AddNew without a folder goes back to the root, so item 2 is not put in tag/sub.
            t.AddNew()
            t.Title.Value = tag & " 2"
            t.Number.Value = 2
            Assert.Equal(0, t.Update())

            Dim r As TestList = Mine(tag)
            Assert.Equal({tag & " 1=1", tag & " 2=2"}, Items(r))
            r.MoveFirst()
            ' Item URLs are relative to the site: "Lists/TestList/" + tag + "/sub/" and then the
            ' item's own part.
            Assert.StartsWith("Lists/TestList/" & tag & "/sub/", r._SPListItem.Url)
            r.MoveNext()
            ' The root item has no tag folder anywhere in its URL.
            Assert.DoesNotContain(tag, r._SPListItem.Url)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' Undo reloads the current item's values; in add state it also leaves the add state, so a
    ' following Update writes nothing new, and the saved items stay.
    <Fact>
    Public Sub Undo_RestoresTheCurrentItem_AndInAddStateDropsTheAdd()
        Dim tag As String = NewTag()
        Try
            Dim t As TestList = Seed(tag, 1)
            ' Changed but not saved; Undo brings back the stored 1.
            t.Number.Value = 99
            t.Undo()
            Assert.Equal(1.0, t.Number.Value)

            t.AddNew()
            t.Title.Value = tag & " undone"
            t.Number.Value = 99
            ' In add state Undo leaves the add, and the current item is again the loaded "tag 1".
            t.Undo()
            Assert.False(t.AddNewState)
            Assert.Equal(tag & " 1", t.Title.Value)
            ' With no add pending, this Update rewrites the loaded item, so the list still holds
            ' one item.
            Assert.Equal(0, t.Update())
            Assert.Equal({tag & " 1=1"}, Items(Mine(tag)))
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' Delete removes the current item, deletes nothing in add state; DeleteAll removes only the loaded items.
    <Fact>
    Public Sub DeleteAndDeleteAll_RemoveOnlyTheLoadedItems()
        Dim tag As String = NewTag()
        ' Loads the whole list first, so the count at the end can show no other item was removed.
        Dim all As New TestList
        Assert.Equal(0, all.Init(SiteUrl, ""))
        Assert.Equal(0, all.LoadAll())
        Dim before As Integer = all.ItemsCount
        Try
            Dim t As TestList = Seed(tag, 1, 2, 3)
            ' Moves to "tag 2", so Delete removes the middle item and leaves 1 and 3.
            t.MoveNext()
            Assert.Equal(0, t.Delete())
            Dim r As TestList = Mine(tag)
            Assert.Equal({tag & " 1=1", tag & " 3=3"}, Items(r))

            ' After AddNew neither Delete nor DeleteAll removes anything: the next load still
            ' finds both items.
            r.AddNew()
            Assert.Equal(0, r.Delete())
            Assert.Equal(0, r.DeleteAll())
            Dim a As TestList = Mine(tag)
            Assert.Equal(2, a.ItemsCount)
            Assert.Equal(0, a.DeleteAll())
            Assert.Equal(0, Mine(tag).ItemsCount)
            ' Same count as before the test, so only the tagged items went; this holds because the
            ' tests run one at a time.
            Assert.Equal(0, all.LoadAll())
            Assert.Equal(before, all.ItemsCount)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' UpdateFromDataTable saves a modified, an added and a deleted row of a GetDataTable table.
    <Fact>
    Public Sub UpdateFromDataTable_SavesModifiedAddedAndDeletedRows()
        Dim tag As String = NewTag()
        Try
            Seed(tag, 1, 2, 3)
            ' The condition is built through WhereFields and CAMLQuery rather than CAML text, and
            ' GetDataTable returns the three tagged rows.
            Dim d As New TestList
            Assert.Equal(0, d.Init(SiteUrl, ""))
            Dim w As New SharepointDAL.WhereFields
            w.Add(d.Title, SharepointDAL.ComparisionOperator.BeginsWith, tag, SharepointDAL.LogicOperator.AND)
            d.CAMLQuery.WhereFieldsGroup.Add(w, SharepointDAL.LogicOperator.AND)
            Dim dt As DataTable = d.GetDataTable()
            Assert.Equal(3, dt.Rows.Count)
            ' The three edits leave rows in the DataRowState values Modified, Deleted and Added,
            ' all of which UpdateFromDataTable must save.
            dt.Rows(0)("Number") = 10
            dt.Rows(1).Delete()
            Dim added As DataRow = dt.NewRow()
            added("Title") = tag & " 4"
            added("Number") = 4
            added("String") = "added"
            dt.Rows.Add(added)

            Assert.Equal(0, d.UpdateFromDataTable())
            ' Both a zero code and an empty ErrorMessage are checked, so an error reported only in
            ' the message would not pass.
            Assert.Equal("", d.ErrorMessage)
            ' Row 1 went from 1 to 10, row 2 was deleted and row 4 added, giving "1=10", "3=3" and
            ' "4=4".
            Assert.Equal({tag & " 1=10", tag & " 3=3", tag & " 4=4"}, Items(Mine(tag)))
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' A modified row saves its user column; once an added row is saved the add state ends, so
    ' Delete removes the current item, the one just added.
    <Fact>
    Public Sub UpdateFromDataTable_SavesAUserColumn_AndEndsTheAddState()
        Dim tag As String = NewTag()
        Try
            Dim p As Projects = MyProjects(tag)
            p.AddNew()
            p.Title.Value = tag & " a"
            ' The user column takes the numeric user ID.
            p.Owner.Value = 7
            Assert.Equal(0, p.Update())
            Dim d As Projects = MyProjects(tag)
            Dim w As New SharepointDAL.WhereFields
            w.Add(d.Title, SharepointDAL.ComparisionOperator.BeginsWith, tag, SharepointDAL.LogicOperator.AND)
            ' The one-argument WhereFieldsGroup.Add, with no logic operator.
            d.CAMLQuery.WhereFieldsGroup.Add(w)
            Dim dt As DataTable = d.GetDataTable()
            dt.Rows(0)("Owner") = 9
            Dim added As DataRow = dt.NewRow()
            added("Title") = tag & " b"
            ' An added row with only Title, so the save must take a row with empty Owner.
            dt.Rows.Add(added)
            Assert.Equal(0, d.UpdateFromDataTable())
            ' The add state has ended and the current item is "tag b", so Delete removes that
            ' item; the reread then finds only "tag a".
            Assert.False(d.AddNewState)
            Assert.Equal(0, d.Delete())

            Dim r As Projects = MyProjects(tag)
            Assert.Equal(1, r.ItemsCount)
            Assert.Equal(tag & " a", r.Title.Value)
            Assert.Equal(9, r.Owner.Value)
            ' LookupValue gives the display name the store holds for user 9, not the number.
            Assert.Equal("Luca Bianchi", r.Owner.LookupValue)
        Finally
            MyProjects(tag).DeleteAll()
        End Try
    End Sub

    ' Moving from an item with a lookup and a multi-value lookup to one with neither gives empty
    ' lookup texts.
    <Fact>
    Public Sub MoveNext_ToAnItemWithoutLookups_GivesEmptyLookupTexts()
        Dim tag As String = NewTag()
        Try
            Dim p As Projects = MyProjects(tag)
            ' A project with no Site or Offices, the item the cursor will move to.
            p.AddNew()
            p.Title.Value = tag
            Assert.Equal(0, p.Update())
            Dim r As New Projects
            Assert.Equal(0, r.Init(SiteUrl, ""))
            ' The existing "Website" item comes first and has both lookups set; the multi-value
            ' lookup text joins its values with a comma.
            Assert.Equal(0, r.Query("<Where><Or>" & TitleCondition("Eq", "Website") & TitleCondition("Eq", tag) & "</Or></Where>"))
            Assert.Equal("Milano", r.Site.LookupValue)
            Assert.Equal("Milano,Roma", r.Offices.LookupValue)
            ' Moving on must clear the lookup texts rather than keep those of "Website".
            r.MoveNext()
            Assert.Equal(tag, r.Title.Value)
            Assert.Equal("", r.Site.LookupValue)
            Assert.Equal("", r.Offices.LookupValue)
            Assert.Empty(r.Offices.LookupValues)
        Finally
            MyProjects(tag).DeleteAll()
        End Try
    End Sub

    ' A CAMLQuery value holding "&" and "<" finds the item stored with that text.
    <Fact>
    Public Sub CAMLQuery_WithAValueToEscape_FindsItsItem()
        Dim tag As String = NewTag()
        Try
            Dim t As TestList = Mine(tag)
            ' Written straight through the SPList, so only the query side of the library is
            ' tested.
            Dim stored As Microsoft.SharePoint.SPListItem = t._SPList.Items.Add()
            stored("Title") = tag & " Smith & Sons <b>"
            stored.Update()
            Dim q As New TestList
            Assert.Equal(0, q.Init(SiteUrl, ""))
            Dim w As New SharepointDAL.WhereFields
            ' The value holds & and <, which must be escaped when the condition becomes CAML XML.
            w.Add(q.Title, SharepointDAL.ComparisionOperator.Equals, tag & " Smith & Sons <b>", SharepointDAL.LogicOperator.AND)
            q.CAMLQuery.WhereFieldsGroup.Add(w)
            ' LoadAll runs the WhereFields condition; exactly one item matches.
            Assert.Equal(0, q.LoadAll())
            Assert.Equal(1, q.ItemsCount)
            Assert.Equal(tag & " Smith & Sons <b>", q.Title.Value)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' A value the column cannot take makes Update return the error, leave the add state and save nothing.
    <Fact>
    Public Sub Update_WithAValueTheColumnCannotTake_ReportsTheErrorAndSavesNothing()
        Dim tag As String = NewTag()
        Try
            Dim t As TestList = Mine(tag)
            t.AddNew()
            t.Title.Value = tag & " bad"
            ' Text that is not a date, in the DateTime column.
            t.DateTime.Value = "no date"
            Assert.NotEqual(0, t.Update())
            ' The message names the column that failed.
            Assert.Contains("DateTime", t.ErrorMessage)
            Assert.False(t.AddNewState)
            Assert.Equal(0, Mine(tag).ItemsCount)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' Upload (OverWrite off and on), read back, rename in its folder, replace the content,
    ' copy to another folder, move to a folder, Update(True) with and without content.
    <Fact>
    Public Sub Document_UploadRenameUpdateCopyAndMove_AreReadBackByNewQueries()
        Dim tag As String = NewTag()
        Dim title As String = tag & " doc"
        Try
            Dim d As New SharedDocuments
            Assert.Equal(0, d.Init(SiteUrl, ""))
            ' The path is relative to the library root, so the file lands in a folder named by the
            ' tag.
            d.AddNew(Utf8("draft"), tag & "/note.txt")
            d.Title.Value = title
            Assert.Equal(0, d.Update())
            ' Without OverWrite an upload to the same URL is an error and the content stays; with
            ' it the content is replaced.
            d.AddNew(Utf8("other"), tag & "/note.txt")
            Assert.NotEqual(0, d.Update())
            Assert.Contains("already exists", d.ErrorMessage)
            Assert.Equal("draft", Utf8(Docs(title).DocLibBinary))
            ' The third argument turns OverWrite on, so this upload replaces "draft".
            d.AddNew(Utf8("first"), tag & "/note.txt", True)
            Assert.Equal(0, d.Update())

            Dim r As SharedDocuments = Docs(title)
            Assert.Equal(1, r.ItemsCount)
            Assert.Equal("note.txt", r.DocLibFileName)
            Assert.Equal("first", Utf8(r.DocLibBinary))
            ' The stream holds the same content as DocLibBinary; Using disposes the reader and
            ' with it the stream.
            Using reader As New IO.StreamReader(r.DocLibBinaryStream)
                Assert.Equal("first", reader.ReadToEnd())
            End Using
            ' Renames the file within its folder; UpdateDocument then replaces its content in
            ' place.
            Assert.Equal(0, r.RenameDocument(tag & "-renamed.txt"))
            Assert.Equal(0, r.UpdateDocument(Utf8("second")))

            r = Docs(title)
            Assert.Equal("Shared Documents/" & tag & "/" & tag & "-renamed.txt", r._SPListItem.Url)
            Assert.Equal("second", Utf8(r.DocLibBinary))
            ' CreateFolders makes tag/copies; the copy keeps Title, so Docs(title) finds it too.
            ' MoveToFolder returns a Boolean, with ErrorMessage as the failure text.
            Assert.Equal(0, r.CopyTo(tag & "/copies", CreateFolders:=True))
            Assert.True(r.MoveToFolder(tag & "/moved", True), r.ErrorMessage)

            r = Docs(title)
            Dim urls As New List(Of String)
            For i As Integer = 1 To r.ItemsCount
                If i > 1 Then r.MoveNext()
                urls.Add(r._SPListItem.Url)
                Assert.Equal("second", Utf8(r.DocLibBinary))
            Next
            ' Both copies hold "second"; the moved file comes back before the copy.
            Assert.Equal({"Shared Documents/" & tag & "/moved/" & tag & "-renamed.txt",
                          "Shared Documents/" & tag & "/copies/" & tag & "-renamed.txt"}, urls)

            r.MoveFirst()
            ' Update(True) writes DocLibBinary to the current file, here the moved one.
            r.DocLibBinary = Utf8("third")
            Assert.Equal(0, r.Update(True))
            Assert.Equal("third", Utf8(Docs(title).DocLibBinary))
            ' Update(True) with no content returns the error UpdateDocument reported.
            r.DocLibBinary = Nothing
            Dim result As Integer = r.Update(True)
            Assert.NotEqual(0, result)
            Assert.Equal(r.ErrorCode, result)
        Finally
            Docs(title).DeleteAll()
        End Try
    End Sub

    ' AddNew(source file, dest) uploads the file's content; a missing source file is an error.
    <Fact>
    Public Sub AddNewFromFile_UploadsItsContent_AndAMissingFileIsAnError()
        Dim tag As String = NewTag()
        Dim title As String = tag & " file"
        ' GetTempFileName creates an empty file, which is then filled; source & ".missing" never
        ' exists.
        Dim source As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(source, "from disk")
            Dim d As New SharedDocuments
            Assert.Equal(0, d.Init(SiteUrl, ""))
            Assert.NotEqual(0, d.AddNew(source & ".missing", tag & "/missing.txt"))
            ' The message starts with the method that failed.
            Assert.Contains("List.AddNew", d.ErrorMessage)
            Assert.Equal(0, d.AddNew(source, tag & "/disk.txt"))
            d.Title.Value = title
            Assert.Equal(0, d.Update())

            Dim r As SharedDocuments = Docs(title)
            Assert.Equal(1, r.ItemsCount)
            Assert.Equal("disk.txt", r.DocLibFileName)
            Assert.Equal("from disk", Utf8(r.DocLibBinary))
        Finally
            ' The temp file is removed even when an assertion fails.
            IO.File.Delete(source)
            Docs(title).DeleteAll()
        End Try
    End Sub

    ' CreateFolder of a nested path on a list; MoveToFolder fails before it and succeeds after.
    <Fact>
    Public Sub CreateFolder_MakesANestedPathThatMoveToFolderCanUse()
        ' A new list each run, so its item and folder counts start at zero.
        Dim name As String = NewTag()
        Dim w As New SharepointDAL.Web
        Assert.Equal(0, w.OpenWeb(SiteUrl))
        Assert.Equal(0, w.CreateList(name, "WriteTests folders", Microsoft.SharePoint.SPListTemplateType.GenericList))
        Dim l As New NewList(name)
        Assert.Equal(0, l.Init(SiteUrl, ""))
        Assert.Equal(0, l.LoadAll())
        l.AddNew()
        l.Title.Value = "to move"
        Assert.Equal(0, l.Update())

        ' Before CreateFolder the path does not exist, and MoveToFolder does not create it.
        Assert.False(l.MoveToFolder("a/b"))
        Assert.Contains("List.MoveToFolder", l.ErrorMessage)
        Dim folder As Microsoft.SharePoint.SPFolder = l.CreateFolder("a/b")
        Assert.NotNull(folder)
        Assert.True(folder.Exists)
        ' The folder URL is relative to the site: "Lists/" + name + "/a/b".
        Assert.Equal("Lists/" & name & "/a/b", folder.Url)
        Assert.True(l.MoveToFolder("a/b"), l.ErrorMessage)

        Dim r As New NewList(name)
        Assert.Equal(0, r.Init(SiteUrl, ""))
        Assert.Equal(0, r.LoadAll())
        ' Still one item, now under a/b.
        Assert.Equal(1, r.ItemsCount)
        Assert.Equal("to move", r.Title.Value)
        Assert.StartsWith("Lists/" & name & "/a/b/", r._SPListItem.Url)
    End Sub

    ' Set then RemoveItemLevelPermissions leave the item with unique assignments of that user only;
    ' Remove on an inheriting item breaks inheritance first; an unknown user throws and changes nothing.
    <Fact>
    Public Sub ItemLevelPermissions_LeaveOnlyTheKeptUsersAssignments()
        Dim tag As String = NewTag()
        Dim sample As New TestList
        Assert.Equal(0, sample.Init(SiteUrl, ""))
        Assert.Equal(0, sample.LoadAll())
        ' Role assignments of the list's first item, which inherits, kept to check at the end that
        ' the list's other items were not touched.
        Dim inherited As Integer = sample._SPListItem.RoleAssignments.Count
        Try
            Dim t As TestList = Seed(tag, 1, 2)
            ' User values have the form "ID;#name". An unknown user ID throws, and the item still
            ' inherits afterwards.
            Assert.ThrowsAny(Of Exception)(Sub() t.SetItemLevelPermissions(t._SPWeb, t._SPListItem, Microsoft.SharePoint.SPRoleType.Contributor, "99;#Nobody"))
            Assert.False(t._SPListItem.HasUniqueRoleAssignments)
            ' Set and then Remove with the same user leave only that user's assignments, with
            ' Contributor among them.
            t.SetItemLevelPermissions(t._SPWeb, t._SPListItem, Microsoft.SharePoint.SPRoleType.Contributor, "9;#Luca Bianchi")
            t.RemoveItemLevelPermissions(t._SPWeb, t._SPListItem, "9;#Luca Bianchi")
            t.MoveNext()
            ' The second item still inherits; Remove breaks inheritance first and keeps the given
            ' user's inherited assignments.
            t.RemoveItemLevelPermissions(t._SPWeb, t._SPListItem, "7;#Maria Rossi")

            Dim r As TestList = Mine(tag)
            ' The two items in order, each with the one login expected to remain on it.
            For Each kept As String In {"EXAMPLE\lbianchi", "EXAMPLE\mrossi"}
                Assert.True(r._SPListItem.HasUniqueRoleAssignments)
                Dim roles As New List(Of Microsoft.SharePoint.SPRoleType)
                For Each a As Microsoft.SharePoint.SPRoleAssignment In r._SPListItem.RoleAssignments
                    Assert.Equal(kept, a.Member.LoginName)
                    roles.AddRange(a.RoleDefinitionBindings.Select(Function(b) b.Type))
                Next
                Assert.Contains(Microsoft.SharePoint.SPRoleType.Contributor, roles)
                r.MoveNext()
            Next

            ' The first item of the list still inherits with the same count, so the changes stayed
            ' on the tagged items.
            Assert.Equal(0, sample.LoadAll())
            Assert.False(sample._SPListItem.HasUniqueRoleAssignments)
            Assert.Equal(inherited, sample._SPListItem.RoleAssignments.Count)
        Finally
            Mine(tag).DeleteAll()
        End Try
    End Sub

    ' ReadFormControls fills the fields for AddNew + Update; WriteFormControls shows the saved item.
    <Fact>
    Public Sub FormControls_AreReadIntoANewItemAndWrittenFromTheSavedOne()
        Dim tag As String = NewTag()
        Try
            Dim p As New Projects
            Assert.Equal(0, p.Init(SiteUrl, ""))
            Assert.Equal(0, p.Query(TitleCAML("BeginsWith", tag)))
            Dim title As New TextBox, active As New CheckBox, budget As New TextBox
            ' Each binding pairs a control with the name of the property to read and write.
            p.Title.BoundControls.Add(title, "Text")
            p.Active.BoundControls.Add(active, "Checked")
            p.Budget.BoundControls.Add(budget, "Text")
            title.Text = tag & " form"
            active.Checked = True
            ' Text, which ReadFormControls must turn into the Number column.
            budget.Text = "2500"
            p.AddNew()
            ' Called after AddNew, so the control values fill the new item's fields.
            p.ReadFormControls()
            Assert.Equal(0, p.Update())

            Dim r As New Projects
            Dim title2 As New TextBox, active2 As New CheckBox, budget2 As New TextBox
            ' Bound before Init, while p bound after Query; both orders work.
            r.Title.BoundControls.Add(title2, "Text")
            r.Active.BoundControls.Add(active2, "Checked")
            r.Budget.BoundControls.Add(budget2, "Text")
            Assert.Equal(0, r.Init(SiteUrl, ""))
            Assert.Equal(0, r.Query(TitleCAML("BeginsWith", tag)))
            Assert.Equal(1, r.ItemsCount)
            ' Writes the current item's fields into the controls; Budget 2500 shows as "2500".
            r.WriteFormControls()
            Assert.Equal(tag & " form", title2.Text)
            Assert.True(active2.Checked)
            Assert.Equal("2500", budget2.Text)
        Finally
            ' A separate instance, since p was declared inside Try and is not in scope in Finally.
            Dim p As New Projects
            Assert.Equal(0, p.Init(SiteUrl, ""))
            Assert.Equal(0, p.Query(TitleCAML("BeginsWith", tag)))
            p.DeleteAll()
        End Try
    End Sub

    ' WriteFormControls(True) blanks the bound controls; after ClearBoundControls nothing is written.
    <Fact>
    Public Sub WriteFormControlsEmpty_BlanksControls_AndClearBoundControlsUnbinds()
        ' Bound before Init; "Website" is an existing item with Active set.
        Dim p As New Projects
        Dim title As New TextBox, active As New CheckBox
        p.Title.BoundControls.Add(title, "Text")
        p.Active.BoundControls.Add(active, "Checked")
        Assert.Equal(0, p.Init(SiteUrl, ""))
        Assert.Equal(0, p.Query(TitleCAML("Eq", "Website")))
        p.WriteFormControls()
        Assert.Equal("Website", title.Text)
        Assert.True(active.Checked)
        ' True blanks every bound control: empty Text and unchecked.
        p.WriteFormControls(True)
        Assert.Equal("", title.Text)
        Assert.False(active.Checked)
        ' Removes the bindings, so the next WriteFormControls leaves the blanked controls as they
        ' are.
        p.ClearBoundControls()
        p.MoveFirst()
        p.WriteFormControls()
        Assert.Equal("", title.Text)
        Assert.False(active.Checked)
    End Sub

    ' Web.CreateList makes a list that List.Init binds and writes to; a second list of that
    ' title and an unknown site are errors.
    <Fact>
    Public Sub WebCreateList_GivesAListThatInitBinds_AndADuplicateTitleIsAnError()
        Dim name As String = NewTag()
        Dim w As New SharepointDAL.Web
        Assert.Equal(0, w.OpenWeb(SiteUrl))
        ' Takes the title, a description and the list template.
        Assert.Equal(0, w.CreateList(name, "WriteTests list", Microsoft.SharePoint.SPListTemplateType.GenericList))
        Dim l As New NewList(name)
        Assert.Equal(0, l.Init(SiteUrl, ""))
        Assert.Equal(0, l.LoadAll())
        ' A new list has no items.
        Assert.Equal(0, l.ItemsCount)
        l.AddNew()
        l.Title.Value = "first"
        Assert.Equal(0, l.Update())

        ' A second list of the same title fails, the message names Web.CreateList, and the first
        ' list keeps its one item.
        Assert.NotEqual(0, w.CreateList(name, "again", Microsoft.SharePoint.SPListTemplateType.GenericList))
        Assert.Contains("Web.CreateList", w.ErrorMessage)
        Dim r As New NewList(name)
        Assert.Equal(0, r.Init(SiteUrl, ""))
        Assert.Equal(0, r.LoadAll())
        Assert.Equal(1, r.ItemsCount)
        Assert.Equal("first", r.Title.Value)

        Dim missing As New SharepointDAL.Web
        ' An unknown site fails in OpenWeb, and the message names that method.
        Assert.NotEqual(0, missing.OpenWeb("http://nosuchsite.example"))
        Assert.Contains("Web.OpenWeb", missing.ErrorMessage)
    End Sub
End Class
