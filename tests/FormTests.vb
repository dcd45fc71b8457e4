''' <summary>
''' The two windows driven through their own controls, as a user joins them. Each MsgBox the
''' programs show is closed by a timer that runs inside its modal loop (see Click).
''' </summary>
Public Class FormTests
    Private Const Url As String = "http://sharepoint.example"

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Clicks a button and returns the texts of the message boxes the click opened. A Windows
    ''' Forms timer ticks inside each box's modal loop, reads the text of every modal form open and
    ''' closes it. Mono's message box form keeps its text in the field msgbox_text.
    ''' </summary>
    Private Shared Function Click(ByVal form As Form, ByVal button As String) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).ToList()
                                           texts.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(box)))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            Find(Of Button)(form, button).PerformClick()
        End Using
        Return texts
    End Function

    ''' <summary>
    ''' Gives item id its sample title back and deletes the items titled added, for a test that
    ''' stopped half-way; other tests expect the sample values.
    ''' </summary>
    Private Shared Sub Restore(ByVal listName As String, ByVal id As Integer, ByVal title As String, Optional ByVal added As String = Nothing)
        Dim list As Microsoft.SharePoint.SPList = New Microsoft.SharePoint.SPSite(Url).OpenWeb("").Lists(listName)
        Dim item As Microsoft.SharePoint.SPListItem = list.GetItemById(id)
        If CStr(item("Title")) <> title Then item("Title") = title : item.Update()
        For Each extra In list.Items.Cast(Of Microsoft.SharePoint.SPListItem)().Where(Function(i) added IsNot Nothing AndAlso CStr(i("Title")) = added).ToList()
            extra.Delete()
        Next
    End Sub

    ' The text boxes bound Number (upper, lower), Load fills the grid; an edited cell, a
    ' new row and a deleted row are saved by Update From DataTable, which shows 0 and no error.
    <Fact>
    Public Sub DevFormLoadsByNumberAndSavesGridChanges()
        Using form As New SharepoinDALDev.Form1
            form.Show()
            Dim grid = Find(Of DataGridView)(form, "DataGridView1")
            Dim rows = Function() grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("Title").Value & " " & r.Cells("Number").Value).ToArray()
            Try
                Find(Of TextBox)(form, "TextBox1").Text = "500"
                Find(Of TextBox)(form, "TextBox2").Text = "150"
                Assert.Empty(Click(form, "Button2"))
                Assert.Equal({"Bravo 150", "Charlie 250", "Delta 400"}, rows())

                ' A cell edit is committed when the current cell leaves its row. A row is added to
                ' the table behind the grid: Mono's grid fails when its new row is typed into.
                grid.Rows(0).Cells("Title").Value = "Bravo edited"
                grid.CurrentCell = grid.Rows(1).Cells("Title")
                CType(grid.DataSource, DataTable).Rows.Add("Golf", "Seventh item", 300)
                Assert.Equal({"0", ""}, Click(form, "Button1"))
                Click(form, "Button2")
                Assert.Equal({"Bravo edited 150", "Charlie 250", "Delta 400", "Golf 300"}, rows())

                ' Back to the sample data. The grid's Delete key removes a row through its
                ' CurrencyManager; Mono's Rows.RemoveAt would leave the DataRow alone.
                grid.Rows(0).Cells("Title").Value = "Bravo"
                grid.CurrentCell = grid.Rows(1).Cells("Title")
                CType(form.BindingContext(grid.DataSource), CurrencyManager).RemoveAt(3)
                Assert.Equal({"0", ""}, Click(form, "Button1"))
                Click(form, "Button2")
                Assert.Equal({"Bravo 150", "Charlie 250", "Delta 400"}, rows())
            Finally
                Restore("TestList", 2, "Bravo", "Golf")
            End Try
        End Using
    End Sub

    ' Button4 creates its list on the site; Batch Update, after a Load, inserts the items
    ' 30001 to 100000 into TestList.
    <Fact>
    Public Sub DevFormCreatesAListAndBatchInserts()
        Using form As New SharepoinDALDev.Form1
            form.Show()
            Assert.Empty(Click(form, "Button4"))
            Dim web As Microsoft.SharePoint.SPWeb = New Microsoft.SharePoint.SPSite(Url).OpenWeb("")
            Assert.Equal(Microsoft.SharePoint.SPBaseType.GenericList, web.Lists("CiccioéPoll").BaseType)
            Find(Of TextBox)(form, "TextBox1").Text = "0"
            Find(Of TextBox)(form, "TextBox2").Text = "0"
            Assert.Empty(Click(form, "Button2"))
            Assert.Equal({"Finit...."}, Click(form, "Button5"))
            Dim query As New Microsoft.SharePoint.SPQuery With {.Query = "<Where><Geq><FieldRef Name='Number'/><Value Type='Number'>30001</Value></Geq></Where>"}
            Dim inserted As Microsoft.SharePoint.SPListItemCollection = web.Lists("TestList").GetItems(query)
            Assert.Equal(70000, inserted.Count)
            Assert.Equal({"30001", "Item 30001", "100000"}, {inserted(0)("Title"), inserted(0)("String"), inserted(69999)("Title")})
        End Using
    End Sub

    ' SP_Sedi_Lavoro.GetItems gives the items as a C_Sedi_Lavoro, UpdateItem saves a changed
    ' Sede, and I_Sedi_Lavoro reads it back.
    <Fact>
    Public Sub SediLavoroExampleClassesReadAndUpdateTheList()
        Dim sedi As New SharepoinDALDev.Form1.SP_Sedi_Lavoro
        Dim reader As New SharepoinDALDev.Form1.I_Sedi_Lavoro
        Try
            Assert.Equal(0, sedi.Init(Url, ""))
            Assert.Equal(0, sedi.LoadAll())
            Assert.Equal({"1 Milano", "2 Roma", "3 Torino"}, sedi.GetItems().LoadAll().Select(Function(x) x.ID & " " & x.Sede))

            sedi.UpdateItem(New SharepoinDALDev.Form1.X_Sedi_Lavoro With {.ID = 2, .Sede = "Roma Nord"})
            Assert.Equal(0, reader.Init(Url, ""))
            Assert.Equal(0, reader.GetItemByID(2))
            Assert.Equal("Roma Nord", reader.Sede)

            sedi.UpdateItem(New SharepoinDALDev.Form1.X_Sedi_Lavoro With {.ID = 2, .Sede = "Roma"})
            Assert.Equal(0, reader.GetItemByID(2))
            Assert.Equal("Roma", reader.Sede)
        Finally
            Restore("Sedi Lavoro", 2, "Roma")
        End Try
    End Sub

    ' Build writes a SharepointDAL.List class for Projects with one member per field the list
    ' adds, plus ID and Title, in each option's form and InterfaceMode; every option's class
    ' compiles against SharepointDAL and Init binds all its members.
    <Fact>
    Public Sub ClassBuilderWritesAClassThatCompilesAndBindsForEveryOption()
        Dim names = {"ID", "Title", "Main_Site", "Owner", "Offices", "Status", "Active", "Budget", "Budget_K"}
        Dim members = {"Public (\w+) as New SharepointDAL\.Field\(", "Public (\w+) as New SharepointDAL\.Field With \{",
                       "Private (\w+) as New SharepointDAL\.Field\(", "Private (\w+) as New SharepointDAL\.Field With \{",
                       "Property (\w+) as SharepointDAL\.Field"}
        Dim modes = {SharepointDAL.InterfaceModeEnum.Public, SharepointDAL.InterfaceModeEnum.Public, SharepointDAL.InterfaceModeEnum.Private,
                     SharepointDAL.InterfaceModeEnum.Private, SharepointDAL.InterfaceModeEnum.Property}
        Dim source As New System.Text.StringBuilder
        Using form As New ClassBuilder.Form1
            form.Show()
            Find(Of TextBox)(form, "SiteURL").Text = Url
            Find(Of TextBox)(form, "SubSite").Text = ""
            Find(Of TextBox)(form, "ListName").Text = "Projects"
            For o = 0 To 4
                Find(Of ComboBox)(form, "cbBuildOption").SelectedIndex = o
                Assert.Single(Click(form, "Button1"))
                Dim code = Find(Of TextBox)(form, "TextBox1").Text
                Assert.Contains("Inherits SharepointDAL.List", code)
                Assert.Equal(names, System.Text.RegularExpressions.Regex.Matches(code, "(?m)^\s*" & members(o)).Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value))
                Assert.DoesNotMatch("Created|Modified", code)
                Assert.Contains("InterfaceMode=InterfaceMode." & modes(o).ToString(), code)
                source.AppendLine("Namespace Option" & o).AppendLine(code).AppendLine("End Namespace")
            Next
        End Using

        Dim built = Reflection.Assembly.Load(Compile(source.ToString()))
        For o = 0 To 4
            Dim list = CType(Activator.CreateInstance(built.GetType("Option" & o & ".Projects")), SharepointDAL.List)
            Assert.Equal(modes(o), list.InterfaceMode)
            Assert.Equal(0, list.Init(Url, ""))
            Assert.Equal(names.Length, list.FieldsCollection.Count)
            If modes(o) = SharepointDAL.InterfaceModeEnum.Property Then
                ' A property stores the Field it is set to.
                Dim field As New SharepointDAL.Field
                CallByName(list, "Title", CallType.Set, field)
                Assert.Same(field, CallByName(list, "Title", CallType.Get))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compiles VB source into a net48 library with the Roslyn vbc of the .NET SDK that the dotnet
    ''' on PATH uses, against the net48 reference assemblies and the loaded SharepointDAL and
    ''' stand-in, and returns the assembly's bytes.
    ''' </summary>
    Private Shared Function Compile(ByVal source As String) As Byte()
        Dim sdks = Run("dotnet", "--list-sdks").Trim().Split(ChrW(10)).Last().Trim() ' "10.0.401 [/usr/share/dotnet/sdk]"
        Dim vbc = IO.Path.Combine(sdks.Substring(sdks.IndexOf("["c) + 1).TrimEnd("]"c), sdks.Split(" "c)(0), "Roslyn", "bincore", "vbc.dll")
        Dim refs = IO.Path.Combine(If(Environment.GetEnvironmentVariable("NUGET_PACKAGES"), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".nuget", "packages")),
                                   "microsoft.netframework.referenceassemblies.net48", "1.0.3", "build", ".NETFramework", "v4.8")
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "FormTests" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Try
            IO.File.WriteAllText(IO.Path.Combine(dir, "Built.vb"), source)
            Dim output = Run("dotnet", String.Format("""{0}"" -nologo -nowarn -nostdlib -sdkpath:""{1}"" -target:library -out:Built.dll -r:System.dll -r:""{2}"" -r:""{3}"" Built.vb",
                                                      vbc, refs, GetType(SharepointDAL.List).Assembly.Location, GetType(Microsoft.SharePoint.SPSite).Assembly.Location), dir)
            Assert.True(IO.File.Exists(IO.Path.Combine(dir, "Built.dll")), output)
            Return IO.File.ReadAllBytes(IO.Path.Combine(dir, "Built.dll"))
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Function

    Private Shared Function Run(ByVal file As String, ByVal args As String, Optional ByVal dir As String = Nothing) As String
        Dim info As New Diagnostics.ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = If(dir, Environment.CurrentDirectory)}
        Using p = Diagnostics.Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function
End Class
