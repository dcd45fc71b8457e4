' The SharePoint stand-in: the one in-memory store of every SPSite in the process, read once from
' the XML file named by SHAREPOINT_STUB_SITES, else Sites.xml beside this assembly. Nothing is
' written back. The file:
'   <Sites>
'     <Site Url="http://host">
'       <User ID="1" Name="..." LoginName="..." Email="..." Notes="..." Role="Administrator"/>
'           Role (an SPRoleType) is the user's role assignment on every web of the site.
'       <Web Name="">                  the root web; a nested <Web Name="sub"> is a sub-web
'         <List Title="..." Type="GenericList|DocumentLibrary" ContentTypes="true|false">
'           <Field Name="internal" Title="display" Type="Text" MaxLength="255" ColName="nvarchar3"
'                  ReadOnly="true" Default="..." List="lookup list" ShowField="Title"
'                  Multiple="true" ResultType="float"/>   (Title defaults to Name)
'           <Folder Url="a/b"/>
'           <Item Folder="a/b" ContentType="..." Field="value" .../>
'               Values by internal name; lookups and users by ID, several IDs joined by ",";
'               numbers and dates in invariant form.
'           <Document Url="folder/name.txt" Field="value" ...>text content</Document>
'         </List>
'       </Web>
'     </Site>
'   </Sites>
Imports System.IO
Imports System.Text

Friend Class SiteData
    Public Url As String
    Public Users As New SPUserCollection
    Public Webs As New List(Of SPWeb)
End Class

Friend Module Store
    Private mSites As List(Of SiteData)
    Private ReadOnly mLock As New Object

    Friend Function FindSite(ByVal url As String) As SiteData
        Dim target As New Uri(url)
        Dim found As SiteData = Nothing
        For Each site As SiteData In Sites()
            Dim siteUri As New Uri(site.Url)
            Dim sitePath As String = siteUri.AbsolutePath.TrimEnd("/"c)
            Dim path As String = target.AbsolutePath.TrimEnd("/"c)
            If String.Equals(siteUri.Scheme, target.Scheme, StringComparison.OrdinalIgnoreCase) AndAlso _
               String.Equals(siteUri.Authority, target.Authority, StringComparison.OrdinalIgnoreCase) AndAlso _
               IsUnder(path, sitePath) Then
                If found Is Nothing OrElse found.Url.Length < site.Url.Length Then found = site
            End If
        Next
        If found Is Nothing Then Throw New FileNotFoundException("The site " & url & " could not be found.")
        Return found
    End Function

    ''' <summary>True when path is prefix itself or lies below it, compared case-insensitively.</summary>
    Friend Function IsUnder(ByVal path As String, ByVal prefix As String) As Boolean
        Return path.Equals(prefix, StringComparison.OrdinalIgnoreCase) OrElse _
            path.StartsWith(prefix & "/", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Sites() As List(Of SiteData)
        SyncLock mLock
            If mSites Is Nothing Then
                Dim file As String = Environment.GetEnvironmentVariable("SHAREPOINT_STUB_SITES")
                If String.IsNullOrEmpty(file) Then
                    file = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Store).Assembly.CodeBase).LocalPath), "Sites.xml")
                End If
                mSites = New List(Of SiteData)
                For Each xSite As XElement In XDocument.Load(file).Root.Elements("Site")
                    mSites.Add(LoadSite(xSite))
                Next
            End If
            Return mSites
        End SyncLock
    End Function

    Private Function LoadSite(ByVal xSite As XElement) As SiteData
        Dim site As New SiteData With {.Url = xSite.@Url.TrimEnd("/"c)}
        For Each xUser As XElement In xSite.Elements("User")
            site.Users.Add(New SPUser(CInt(xUser.@ID), xUser.@Name, xUser.@LoginName, xUser.@Email, xUser.@Notes))
        Next
        LoadWeb(site, Nothing, xSite.Element("Web"))
        For Each web As SPWeb In site.Webs
            For Each xUser As XElement In xSite.Elements("User").Where(Function(u) u.@Role IsNot Nothing)
                Dim assignment As New SPRoleAssignment(site.Users.GetByID(CInt(xUser.@ID)))
                assignment.RoleDefinitionBindings.Add(web.RoleDefinitions.GetByType([Enum].Parse(GetType(SPRoleType), xUser.@Role)))
                web.RoleAssignments.Add(assignment)
            Next
        Next
        Return site
    End Function

    Private Sub LoadWeb(ByVal site As SiteData, ByVal parent As SPWeb, ByVal xWeb As XElement)
        Dim web As New SPWeb(site, parent, If(xWeb.@Name, ""))
        site.Webs.Add(web)
        For Each xList As XElement In xWeb.Elements("List")
            Dim isLibrary As Boolean = xList.@Type = "DocumentLibrary"
            Dim list As SPList = web.Lists.AddList(xList.@Title, If(isLibrary, SPBaseType.DocumentLibrary, SPBaseType.GenericList), xList.@ContentTypes = "true")
            For Each xField As XElement In xList.Elements("Field")
                list.Fields.AddField(xField)
            Next
            For Each xFolder As XElement In xList.Elements("Folder")
                list.AddFolder(xFolder.@Url)
            Next
            For Each xItem As XElement In xList.Elements().Where(Function(e) e.Name = "Item" OrElse e.Name = "Document")
                Dim row As New ItemRow With {.Folder = If(xItem.@Folder, "")}
                If xItem.Name = "Document" Then
                    Dim url As String = xItem.@Url
                    row.Folder = If(url.Contains("/"), url.Substring(0, url.LastIndexOf("/"c)), "")
                    row.Name = url.Substring(url.LastIndexOf("/"c) + 1)
                    row.Content = Encoding.UTF8.GetBytes(xItem.Value)
                End If
                list.AddFolder(row.Folder)
                For Each xValue As XAttribute In xItem.Attributes().Where(Function(a) a.Name <> "Url" AndAlso a.Name <> "Folder")
                    Dim field As SPField = list.Fields.GetFieldByInternalName(xValue.Name.LocalName)
                    row.Values(field.InternalName) = field.ToStored(xValue.Value)
                Next
                list.Save(row)
            Next
        Next
        For Each xSub As XElement In xWeb.Elements("Web")
            LoadWeb(site, web, xSub)
        Next
    End Sub
End Module
