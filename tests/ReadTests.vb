' Reading through SharepointDAL (binding, loading, DataTables, by ID, the SQL view, CAML text and
' errors) on the stand-in's sample site. Other test files write to the same store, so every
' assertion on TestList filters to known numbers or titles, and nothing here writes.
Public Class ReadTests
    ''' <summary>
    ''' Store.FindSite matches a URL to the site whose Url it equals or lies under, comparing
    ''' scheme, host and path case-insensitively, so this URL and Url &amp; "/Lists/TestList" both
    ''' reach the sample site.
    ''' </summary>
    Private Const Url As String = "http://sharepoint.example"
    ' Bravo 150, Charlie 250, Delta 400, Echo 600, by Number.
    Private Const RangeCaml As String = "<Where><And><Geq><FieldRef Name='Number'/><Value Type='Number'>100</Value></Geq><Leq><FieldRef Name='Number'/><Value Type='Number'>700</Value></Leq></And></Where><OrderBy><FieldRef Name='Number'/></OrderBy>"

    ''' <summary>
    ''' TestList sets no InterfaceMode, so Init binds its public Field fields by name, which gives
    ''' the count of 3 in EveryInterfaceModeBindsItsMembers. Init looks up the ListName set in the
    ''' constructor, and returns 1 when that name is empty.
    ''' </summary>
    Private Class TestList
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Number As New SharepointDAL.Field("Number", "Number", SharepointDAL.SPFieldType.Number)
        ''' <summary>
        ''' ID holds the item's counter. GetItemByIDAndByIDCAML reads it after a Query and passes it
        ''' to GetItemByID.
        ''' </summary>
        Public ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter, True)
        Public Sub New()
            ListName = "TestList"
        End Sub
    End Class

    ''' <summary>
    ''' ID is Private, so only the Private InterfaceMode binds it, because that mode takes Field
    ''' fields of any access. The test sets that mode and counts 2.
    ''' </summary>
    Private Class Sedi
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Private ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter)
        Public Sub New()
            ListName = "Sedi Lavoro"
        End Sub
    End Class

    ''' <summary>
    ''' The constructor sets Property mode, so Init binds these seven Field properties. Each first
    ''' argument is the internal name: Site and BudgetK show as Main Site and Budget K in the SQL
    ''' view, and FieldsCollection finds them only by the internal name.
    ''' </summary>
    Private Class Projects
        Inherits SharepointDAL.List
        Public Property Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Property Site As New SharepointDAL.Field("Site", "Site", SharepointDAL.SPFieldType.Lookup)
        Public Property Owner As New SharepointDAL.Field("Owner", "Owner", SharepointDAL.SPFieldType.User)
        Public Property Offices As New SharepointDAL.Field("Offices", "Offices", SharepointDAL.SPFieldType.Lookup)
        Public Property Status As New SharepointDAL.Field("Status", "Status", SharepointDAL.SPFieldType.Choice)
        Public Property Budget As New SharepointDAL.Field("Budget", "Budget", SharepointDAL.SPFieldType.Number)
        Public Property BudgetK As New SharepointDAL.Field("BudgetK", "BudgetK", SharepointDAL.SPFieldType.Calculated)
        Public Sub New()
            ListName = "Projects"
            InterfaceMode = SharepointDAL.InterfaceModeEnum.Property
        End Sub
    End Class

    ''' <summary>
    ''' Tasks is on the sub-web team, not the root web, so InitOverloadsAndEmptyListName reaches it
    ''' with Init("team"). Owner is a user field, and its LookupValue is the user's display text.
    ''' </summary>
    Private Class Tasks
        Inherits SharepointDAL.List
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public Owner As New SharepointDAL.Field("Owner", "Owner", SharepointDAL.SPFieldType.User)
        Public Sub New()
            ListName = "Tasks"
        End Sub
    End Class

    ''' <summary>
    ''' Builds single-quoted CAML for Title equal to title. The title goes in as it is, so callers
    ''' pass plain words such as Bravo.
    ''' </summary>
    Private Shared Function ByTitle(ByVal title As String) As String
        Return "<Where><Eq><FieldRef Name='Title'/><Value Type='Text'>" & title & "</Value></Eq></Where>"
    End Function

    ''' <summary>
    ''' Joins the Title of every row with commas in table order, so an assert checks both which rows
    ''' came back and their order.
    ''' </summary>
    Private Shared Function Titles(ByVal table As DataTable) As String
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Title"))))
    End Function

    ' Number from 100 to 700 through the CAMLQuery builder, as SharepoinDALDev's Load does.
    Private Shared Sub FilterRange(ByVal t As TestList)
        ' Both conditions carry AND, so the group renders as one <And> of Geq 100 and Leq 700, the
        ' shape CAMLTextAndFieldsLookups asserts. It matches Bravo 150, Charlie 250, Delta 400 and
        ' Echo 600, but not Alpha 50 or Foxtrot 900.
        Dim g As New SharepointDAL.WhereFields
        g.Add(t.Number, SharepointDAL.ComparisionOperator.GreaterThanOrEqualTo, 100, SharepointDAL.LogicOperator.AND)
        g.Add(t.Number, SharepointDAL.ComparisionOperator.LessThanOrEqualTo, 700, SharepointDAL.LogicOperator.AND)
        t.CAMLQuery.WhereFieldsGroup.Add(g)
    End Sub

    ''' <summary>
    ''' Each mode is checked twice: by the member count Init binds, and by a value Query writes into
    ''' a bound member. A member that is counted but never filled still fails.
    ''' </summary>
    <Fact>
    Public Sub EveryInterfaceModeBindsItsMembers()
        ' Public: the public Field fields, by name; Private: Field fields of any access.
        Dim pub As New TestList
        Assert.Equal(0, pub.Init(Url, ""))
        Assert.Equal(3, pub.FieldsCollection.Count)
        ' Query loads the first match into the bound fields. A Number field's Value is a Double,
        ' so it must equal 150.0 and not the Integer 150.
        Assert.Equal(0, pub.Query(ByTitle("Bravo")))
        Assert.Equal(150.0, pub.Number.Value)
        Dim prv As New Sedi With {.InterfaceMode = SharepointDAL.InterfaceModeEnum.Private}
        Assert.Equal(0, prv.Init(Url, ""))
        Assert.Equal(2, prv.FieldsCollection.Count)
        Assert.Equal(0, prv.Query(ByTitle("Roma")))
        ' The counter ID comes back as an Integer, unlike Number. Roma is item 2 of Sedi Lavoro.
        Assert.Equal(2, prv.FieldsCollection("ID").Value)
        ' Property: the Field properties.
        Dim prop As New Projects
        Assert.Equal(0, prop.Init(Url, ""))
        ' Seven is every Field property Projects declares; it has no ID member.
        Assert.Equal(7, prop.FieldsCollection.Count)
        Assert.Equal(0, prop.Query(ByTitle("Training")))
        Assert.Equal(4000.0, prop.Budget.Value)
    End Sub

    <Fact>
    Public Sub InitOverloadsAndEmptyListName()
        Dim spSite As New Microsoft.SharePoint.SPSite(Url)
        ' Init(web) on a sub-web, with _SPSite set.
        Dim k As New Tasks With {._SPSite = spSite}
        ' With _SPSite already set, Init takes only the web name. After LoadAll the first Tasks
        ' item is current.
        Assert.Equal(0, k.Init("team"))
        Assert.Equal(0, k.LoadAll())
        Assert.Equal("Plan the release", k.Title.Value)
        Assert.Equal("Site Admin", k.Owner.LookupValue)
        ' Init() with _SPWeb set.
        Dim t As New TestList With {._SPWeb = spSite.OpenWeb("")}
        Assert.Equal(0, t.Init())
        Assert.Equal(0, t.Query(ByTitle("Alpha")))
        Assert.Equal(50.0, t.Number.Value)
        ' InitByListUrl.
        Dim u As New TestList
        ' InitByListUrl resolves the web and the list from one URL and fills BaseType from the
        ' list.
        Assert.Equal(0, u.InitByListUrl(Url & "/Lists/TestList"))
        Assert.Equal(SharepointDAL.SPBaseType.GenericList, u.BaseType)
        Assert.Equal(0, u.Query(ByTitle("Foxtrot")))
        Assert.Equal(900.0, u.Number.Value)
        ' An empty ListName: 1 and the error, from both Init overloads that check it.
        Dim e As New TestList With {.ListName = "", ._SPSite = spSite}
        Assert.Equal(1, e.Init(Url, ""))
        Assert.Equal(1, e.ErrorCode)
        Assert.Contains("No ListName specified", e.ErrorMessage)
        Assert.Equal(1, e.Init(""))
        Assert.Contains("No ListName specified", e.ErrorMessage)
        ' A class that never sets ListName gets the same.
        Dim n As New SharepointDAL.List
        Assert.Equal(1, n.Init(Url, ""))
        Assert.Contains("No ListName specified", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub LoadAllWithCAMLQueryFilterOrderAndMoves()
        Dim t As New TestList
        Assert.Equal(0, t.Init(Url, ""))
        FilterRange(t)
        ' False makes the Number ordering descending, so Echo 600 comes first and Bravo 150 last.
        t.CAMLQuery.OrderByFields.Add(t.Number, False)
        Assert.Equal(0, t.LoadAll())
        ' CurrentItem counts from 1 within the page. With no RowLimit, all four matches fit on
        ' page 1.
        Assert.Equal(4, t.ItemsCount)
        Assert.Equal(1, t.CurrentPage)
        Assert.Equal(1, t.CurrentItem)
        Assert.Equal("Echo", t.Title.Value)
        Assert.Equal(600.0, t.Number.Value)
        t.MoveNext()
        Assert.Equal("Delta", t.Title.Value)
        t.MoveLast()
        Assert.Equal(4, t.CurrentItem)
        Assert.Equal("Bravo", t.Title.Value)
        ' MoveNext on the last item stays on item 4; it neither wraps nor fails.
        t.MoveNext()
        Assert.Equal(4, t.CurrentItem)
        ' MovePrevious from 4 gives 3, which is Charlie 250 in descending order.
        t.MovePrevious()
        Assert.Equal(3, t.CurrentItem)
        Assert.Equal("Charlie", t.Title.Value)
        t.MoveFirst()
        Assert.Equal("Echo", t.Title.Value)
        ' A query set through CAMLQueryString serves LoadAll and GetDataTable.
        t.CAMLQueryString = ByTitle("Charlie")
        Assert.Equal(0, t.LoadAll())
        Assert.Equal(1, t.ItemsCount)
        Assert.Equal("Charlie", Titles(t.GetDataTable()))
    End Sub

    <Fact>
    Public Sub PagedLoadAllRaisesItemsLoadedPerPage()
        ' RowLimit 2 with the four range matches gives two pages: Bravo and Charlie, then Delta
        ' and Echo, in the ascending order of RangeCaml's OrderBy.
        Dim t As New TestList With {.RowLimit = 2}
        Assert.Equal(0, t.Init(Url, ""))
        Dim pages As New List(Of String)
        ' ItemsLoaded fires once per page after that page's items are in. The handler's MoveFirst
        ' reads each page's first item.
        AddHandler t.ItemsLoaded, Sub()
                                      t.MoveFirst()
                                      pages.Add(t.CurrentPage & ":" & t.ItemsCount & ":" & CStr(t.Title.Value))
                                  End Sub
        Assert.Equal(0, t.LoadAll(RangeCaml, True))
        Assert.Equal({"1:2:Bravo", "2:2:Delta"}, pages)
        ' After the load the last page stays current, still on Delta, where the handler moved.
        Assert.Equal(2, t.CurrentPage)
        Assert.Equal("Delta", t.Title.Value)
    End Sub

    <Fact>
    Public Sub ContentTypeFilterWithCAMLQueryAndCurrentItemValues()
        Dim p As New Projects
        Assert.Equal(0, p.Init(Url, ""))
        Dim g As New SharepointDAL.WhereFields
        ' Budget above 5000 matches Warehouse among the Task items and Website among the Item
        ' items.
        g.Add(p.Budget, SharepointDAL.ComparisionOperator.GreaterThan, 5000, SharepointDAL.LogicOperator.AND)
        p.CAMLQuery.WhereFieldsGroup.Add(g)
        p.ContentType = "Task"
        Assert.Equal(0, p.LoadAll())
        Assert.Equal(1, p.ItemsCount)
        Assert.Equal("Warehouse", p.Title.Value)
        ' A second load filters on the new content type only.
        p.ContentType = "Item"
        Assert.Equal(0, p.LoadAll())
        Assert.Equal("Website", p.Title.Value)
        Assert.Equal(1, p.Site.Value)
        Assert.Equal("Milano", p.Site.LookupValue)
        ' A user field works like a lookup: Value is the user's ID and LookupValue is the user's
        ' display text.
        Assert.Equal(7, p.Owner.Value)
        Assert.Equal("Maria Rossi", p.Owner.LookupValue)
        ' A field with several lookup values gives their texts joined by a comma.
        Assert.Equal("Milano,Roma", p.Offices.LookupValue)
        Assert.Equal(12.5, p.BudgetK.Value)
        ' With groups joined by OR the content type holds for the whole query.
        Dim q As New Projects
        Assert.Equal(0, q.Init(Url, ""))
        Dim a As New SharepointDAL.WhereFields, b As New SharepointDAL.WhereFields
        a.Add(q.Title, SharepointDAL.ComparisionOperator.Equals, "Website", SharepointDAL.LogicOperator.AND)
        b.Add(q.Title, SharepointDAL.ComparisionOperator.Equals, "Training", SharepointDAL.LogicOperator.AND)
        ' Group a is joined to b by OR, yet the Task content type still rules Website out, leaving
        ' only Training.
        q.CAMLQuery.WhereFieldsGroup.Add(a, SharepointDAL.LogicOperator.OR)
        q.CAMLQuery.WhereFieldsGroup.Add(b)
        q.ContentType = "Task"
        Assert.Equal(0, q.LoadAll())
        Assert.Equal(1, q.ItemsCount)
        Assert.Equal("Training", q.Title.Value)
    End Sub

    <Fact>
    Public Sub DataTableWithLookupAndUserColumnsAndDistinct()
        ' IncludeLookUpValuesInDataTable adds, for each lookup or user column X, the text columns
        ' X$ID and X$. A user column also gets X$LOGINNAME.
        Dim p As New Projects With {.IncludeLookUpValuesInDataTable = True}
        Assert.Equal(0, p.Init(Url, ""))
        Dim r As DataRow = p.GetDataTable().Select("Title = 'Website'").Single()
        Assert.Equal(1, r("Site"))
        Assert.Equal("1", r("Site$ID"))
        Assert.Equal("Milano", r("Site$"))
        Assert.Equal(7, r("Owner"))
        Assert.Equal("7", r("Owner$ID"))
        Assert.Equal("Maria Rossi", r("Owner$"))
        Assert.Equal("EXAMPLE\mrossi", r("Owner$LOGINNAME"))
        ' For a multiple lookup, the X column holds only the first ID, 1, while X$ID and X$ list
        ' both values, "1,2" and "Milano,Roma".
        Assert.Equal(1, r("Offices"))
        Assert.Equal("1,2", r("Offices$ID"))
        Assert.Equal("Milano,Roma", r("Offices$"))
        Assert.Equal(12.5, CDbl(r("BudgetK")))
        ' GetDataTableDistinct returns just the named column, with each Status value once.
        Dim d As DataTable = p.GetDataTableDistinct("Status")
        Assert.Equal(1, d.Columns.Count)
        Assert.Single(d.Select("Status = 'Open'"))
        Assert.Single(d.Select("Status = 'Closed'"))
    End Sub

    <Fact>
    Public Sub PagedDataTableStopsWhenCancelled()
        ' RowLimit 2 and ascending Number order make page 1 Bravo and Charlie, and page 2 Delta
        ' and Echo.
        Dim t As New TestList With {.RowLimit = 2}
        Assert.Equal(0, t.Init(Url, ""))
        FilterRange(t)
        t.CAMLQuery.OrderByFields.Add(t.Number)
        Dim pages As Integer = 0
        ' Setting the ByRef cancel to True stops the paged read after the page that was just
        ' loaded.
        Dim stopper As SharepointDAL.List.DataTableLoadedEventHandler = Sub(ByRef cancel As Boolean)
                                                                            pages += 1
                                                                            cancel = True
                                                                        End Sub
        AddHandler t.DataTableLoaded, stopper
        ' Only page 1 is read before the cancel, so the table holds two rows and the handler ran
        ' once.
        Assert.Equal("Bravo,Charlie", Titles(t.GetDataTable(True, False, False)))
        Assert.Equal(1, pages)
        ' Without the handler the next call reads every page again from the first.
        RemoveHandler t.DataTableLoaded, stopper
        Assert.Equal("Bravo,Charlie,Delta,Echo", Titles(t.GetDataTable(True, False, False)))
        ' CurrentPage ends at 2, the last of the two pages, so the earlier cancel left no limit
        ' behind.
        Assert.Equal(2, t.CurrentPage)
    End Sub

    <Fact>
    Public Sub GetItemByIDAndByIDCAML()
        Dim t As New TestList
        Assert.Equal(0, t.Init(Url, ""))
        Assert.Equal(0, t.Query(ByTitle("Charlie")))
        ' Charlie's ID comes from a query, so the test does not rely on a fixed item number.
        Dim id As Integer = t.ID.Value
        Dim u As New TestList
        Assert.Equal(0, u.Init(Url, ""))
        Assert.Equal(0, u.GetItemByID(id))
        Assert.Equal("Charlie", u.Title.Value)
        Assert.Equal(250.0, u.Number.Value)
        ' GetItemByIDCAML returns the item itself, indexed by field name, where GetItemByID fills
        ' the bound fields and returns a code.
        Assert.Equal("Charlie", u.GetItemByIDCAML(id)("Title"))
        ' For a missing ID, GetItemByID returns non-zero and GetItemByIDCAML returns Nothing. Each
        ' sets an ErrorMessage that starts with its own name.
        Assert.NotEqual(0, u.GetItemByID(-1))
        Assert.StartsWith("List.GetItemByID.", u.ErrorMessage)
        Assert.Null(u.GetItemByIDCAML(-1))
        Assert.StartsWith("List.GetItemByIDCAML.", u.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SQLViewNamesColumnsByColNameAndTitle()
        Dim p As New Projects
        Assert.Equal(0, p.Init(Url, ""))
        ' Each bound field becomes ALLUSERDATA with the list field's storage column, aliased by
        ' its display title, in the class's member order. The WHERE limits rows to this list's ID.
        Assert.Equal("SELECT ALLUSERDATA.nvarchar1 AS [Title],ALLUSERDATA.int1 AS [Main Site],ALLUSERDATA.int2 AS [Owner]," &
                     "ALLUSERDATA.ntext1 AS [Offices],ALLUSERDATA.nvarchar4 AS [Status],ALLUSERDATA.float2 AS [Budget]," &
                     "ALLUSERDATA.sql_variant1 AS [Budget K] FROM ALLUSERDATA WHERE ALLUSERDATA.TP_LISTID ='" & p._SPList.ID.ToString & "'",
                     p.GetSQLView())
    End Sub

    Private Shared Function Cond(ByVal op As String, ByVal name As String, ByVal type As String, ByVal value As String) As String
        ' Uses double-quoted attributes, the form the CAMLQuery builders emit, unlike ByTitle's
        ' single quotes.
        Return "<" & op & "><FieldRef Name=""" & name & """/><Value Type=""" & type & """>" & value & "</Value></" & op & ">"
    End Function

    <Fact>
    Public Sub CAMLTextAndFieldsLookups()
        ' These fields are built without Init: to write FieldRef and Value Type, the builders need
        ' only the internal name and the type.
        Dim num As New SharepointDAL.Field("Number", "Number", SharepointDAL.SPFieldType.Number)
        Dim title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Dim range As String = Cond("Geq", "Number", "Number", "100") & Cond("Leq", "Number", "Number", "700")
        Dim orderBy As String = "<OrderBy><FieldRef Name=""Title"" Ascending=""TRUE""/><FieldRef Name=""Number"" Ascending=""FALSE""/></OrderBy>"
        ' Two groups joined by the first group's AND.
        Dim q As New SharepointDAL.CAMLQuery
        Dim g0 As New SharepointDAL.WhereFields, g1 As New SharepointDAL.WhereFields
        g0.Add(num, SharepointDAL.ComparisionOperator.GreaterThanOrEqualTo, 100, SharepointDAL.LogicOperator.AND)
        g0.Add(num, SharepointDAL.ComparisionOperator.LessThanOrEqualTo, 700, SharepointDAL.LogicOperator.AND)
        g1.Add(title, SharepointDAL.ComparisionOperator.Equals, "Bravo", SharepointDAL.LogicOperator.OR)
        g1.Add(title, SharepointDAL.ComparisionOperator.Equals, "Delta", SharepointDAL.LogicOperator.OR)
        ' Add returns True when it takes the group. The operator passed with g0 joins it to the
        ' next group; g1's OR has no group after it and does not appear in the output.
        Assert.True(q.WhereFieldsGroup.Add(g0, SharepointDAL.LogicOperator.AND))
        q.WhereFieldsGroup.Add(g1, SharepointDAL.LogicOperator.OR)
        ' OrderByFields.Add without a second argument sorts ascending and writes Ascending="TRUE";
        ' False writes "FALSE".
        q.OrderByFields.Add(title)
        q.OrderByFields.Add(num, False)
        Assert.Equal(orderBy, q.OrderByFields.BuildCAMLOrderBy())
        ' Whitespace counts in this match: BuildCAMLQueryString puts a CRLF after <Where> and
        ' after </Where>, and a space after each opening <And>.
        Assert.Equal("<Where>" & vbCrLf & "<And> <And> " & range & "</And><Or>" & Cond("Eq", "Title", "Text", "Bravo") &
                     Cond("Eq", "Title", "Text", "Delta") & "</Or></And></Where>" & vbCrLf & orderBy, q.BuildCAMLQueryString())
        ' One group whose operator changes: the AND run, then the OR run, each once.
        Dim q2 As New SharepointDAL.CAMLQuery
        Dim g2 As New SharepointDAL.WhereFields
        g2.Add(num, SharepointDAL.ComparisionOperator.GreaterThanOrEqualTo, 100, SharepointDAL.LogicOperator.AND)
        g2.Add(title, SharepointDAL.ComparisionOperator.Equals, "Alpha", SharepointDAL.LogicOperator.OR)
        g2.Add(title, SharepointDAL.ComparisionOperator.Equals, "Bravo", SharepointDAL.LogicOperator.OR)
        q2.WhereFieldsGroup.Add(g2)
        ' The lone AND condition gets no <And> of its own. The OR on the next condition nests it,
        ' together with the Alpha/Bravo <Or>, inside an outer <Or>.
        Assert.Equal("<Where>" & vbCrLf & "<Or>" & Cond("Geq", "Number", "Number", "100") & "<Or>" & Cond("Eq", "Title", "Text", "Alpha") &
                     Cond("Eq", "Title", "Text", "Bravo") & "</Or></Or></Where>" & vbCrLf, q2.BuildCAMLQueryString())
        ' A condition bound to a control takes the control's value.
        Dim q3 As New SharepointDAL.CAMLQuery, g5 As New SharepointDAL.WhereFields
        g5.AddBoundControl(num, SharepointDAL.ComparisionOperator.GreaterThanOrEqualTo, New TextBox With {.Text = "100"}, "Text", SharepointDAL.LogicOperator.AND)
        q3.WhereFieldsGroup.Add(g5)
        ' The Text property is read when the query is built. A single condition sits directly
        ' inside <Where>, with no <And> around it.
        Assert.Equal("<Where>" & vbCrLf & Cond("Geq", "Number", "Number", "100") & "</Where>" & vbCrLf, q3.BuildCAMLQueryString())
        ' xWhereFieldsGroup: the shape of its own example, (a AND b) OR (c OR d), and a second
        ' group joined to it by the group's own OR.
        Dim x As New SharepointDAL.xWhereFieldsGroup
        Dim g3 As New SharepointDAL.WhereFields, g4 As New SharepointDAL.WhereFields
        g3.Add(num, SharepointDAL.ComparisionOperator.GreaterThanOrEqualTo, 100, SharepointDAL.LogicOperator.AND)
        g3.Add(num, SharepointDAL.ComparisionOperator.LessThanOrEqualTo, 700, SharepointDAL.LogicOperator.AND)
        g3.Add(title, SharepointDAL.ComparisionOperator.Equals, "Alpha", SharepointDAL.LogicOperator.OR)
        g3.Add(title, SharepointDAL.ComparisionOperator.Equals, "Bravo", SharepointDAL.LogicOperator.OR)
        g4.Add(title, SharepointDAL.ComparisionOperator.Equals, "Echo", SharepointDAL.LogicOperator.AND)
        x.AddWhereFields(g3)
        x.AddWhereFields(g4, SharepointDAL.LogicOperator.OR)
        x.OrderByFields.Add(title)
        x.OrderByFields.Add(num, False)
        Dim caml As String = ""
        ' BuildCAMLQuery returns True and writes the text into caml, with no CRLFs, unlike
        ' BuildCAMLQueryString.
        Assert.True(x.BuildCAMLQuery(caml))
        ' Inside g3 the AND run is wrapped in <And> and the OR run in <Or>, joined by an <Or>.
        ' That pair is then joined by a further <Or> to g4's single, unwrapped condition.
        Assert.Equal("<Where><Or><Or><And> " & range & "</And><Or>" & Cond("Eq", "Title", "Text", "Alpha") & Cond("Eq", "Title", "Text", "Bravo") &
                     "</Or></Or>" & Cond("Eq", "Title", "Text", "Echo") & "</Or></Where>" & orderBy, caml)
        ' Fields: by index and by internal name (not by display title).
        Dim p As New Projects
        Assert.Equal(0, p.Init(Url, ""))
        ' Index 1 gives Site, the second member Projects declares.
        Assert.Same(p.Site, p.FieldsCollection(1))
        Assert.Same(p.Site, p.FieldsCollection("Site"))
        Assert.Null(p.FieldsCollection("Main Site"))
    End Sub

    <Fact>
    Public Sub ErrorsAfterFailingCallsAndDispose()
        Dim t As New TestList With {.RowLimit = 1}
        ' A missing list makes InitByListUrl return non-zero with ErrorCode 1 and a message that
        ' starts with List.InitByUrl.
        Assert.NotEqual(0, t.InitByListUrl(Url & "/Lists/NoSuchList"))
        Assert.Equal(1, t.ErrorCode)
        Assert.StartsWith("List.InitByUrl.", t.ErrorMessage)
        ' A call that succeeds clears the error.
        Assert.Equal(0, t.Init(Url, ""))
        Assert.Equal(0, t.ErrorCode)
        Assert.Equal("", t.ErrorMessage)
        Assert.Null(t.Exception)
        ' An unknown field makes LoadAll fail with ErrorCode 2, and Exception keeps the
        ' SPException that was raised.
        Assert.NotEqual(0, t.LoadAll("<Where><Eq><FieldRef Name='NoSuchField'/><Value Type='Text'>x</Value></Eq></Where>"))
        Assert.Equal(2, t.ErrorCode)
        Assert.StartsWith("List.LoadAll.", t.ErrorMessage)
        Assert.IsType(Of Microsoft.SharePoint.SPException)(t.Exception)
        ' A Where holds one condition: two side by side are refused.
        Assert.NotEqual(0, t.LoadAll("<Where>" & Cond("Eq", "Title", "Text", "Alpha") & Cond("Eq", "Title", "Text", "Bravo") & "</Where>"))
        Assert.IsType(Of Microsoft.SharePoint.SPException)(t.Exception)
        ' Dispose releases the DataTable the list built.
        Dim disposed As Boolean = False
        ' The handler watches the table GetDataTable returned; Dispose on the list must dispose
        ' that same table.
        AddHandler t.GetDataTable().Disposed, Sub() disposed = True
        t.Dispose()
        Assert.True(disposed)
    End Sub
End Class
