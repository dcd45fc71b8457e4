' The SharePoint stand-in: site collections, webs, users and role assignments, kept in memory.

Public Class SPSite
    Private mData As SiteData
    Private mRequestUrl As String

    ''' <summary>Opens the site of the store that holds requestUrl; throws for any other URL.</summary>
    Public Sub New(ByVal requestUrl As String)
        mData = Store.FindSite(requestUrl)
        mRequestUrl = requestUrl
    End Sub
    Friend Sub New(ByVal data As SiteData)
        mData = data
        mRequestUrl = data.Url
    End Sub

    Public ReadOnly Property Url() As String
        Get
            Return mData.Url
        End Get
    End Property
    Public ReadOnly Property RootWeb() As SPWeb
        Get
            Return mData.Webs(0)
        End Get
    End Property
    Public ReadOnly Property AllWebs() As SPWebCollection
        Get
            Return New SPWebCollection(Me)
        End Get
    End Property

    ''' <summary>The web with that server-relative or site-relative URL; "" is the root web.</summary>
    Public Function OpenWeb(ByVal strUrl As String) As SPWeb
        Dim wanted As String = strUrl.Trim("/"c)
        For Each web As SPWeb In mData.Webs
            If web.ServerRelativeUrl.Trim("/"c).Equals(wanted, StringComparison.OrdinalIgnoreCase) Then Return web
        Next
        ' An unknown URL throws here, while SharePoint's SPSite.OpenWeb returns an SPWeb whose
        ' Exists is false and only throws when its other members are used.
        Throw New SPException("There is no web named """ & strUrl & """.")
    End Function
    ''' <summary>The deepest web that the URL given to New lies in.</summary>
    Public Function OpenWeb() As SPWeb
        Return WebOf(mData, mRequestUrl)
    End Function

    Friend Shared Function WebOf(ByVal data As SiteData, ByVal url As String) As SPWeb
        Dim found As SPWeb = data.Webs(0)
        For Each web As SPWeb In data.Webs
            If Store.IsUnder(url.TrimEnd("/"c), web.Url) AndAlso web.Url.Length > found.Url.Length Then found = web
        Next
        Return found
    End Function

    ''' <summary>
    ''' Does nothing in this stub, unlike SharePoint, where SPSite.Dispose frees the resources
    ''' behind the site object.
    ''' </summary>
    Public Sub Dispose()
    End Sub
End Class

Public Class SPWebCollection
    Private mSite As SPSite
    Friend Sub New(ByVal site As SPSite)
        mSite = site
    End Sub
    Default Public ReadOnly Property Item(ByVal strUrl As String) As SPWeb
        Get
            Return mSite.OpenWeb(strUrl)
        End Get
    End Property
End Class

Public Class SPWeb
    Friend mSite As SiteData
    Private mName As String
    Private mServerRelativeUrl As String
    Private mLists As SPListCollection
    Private mRoleDefinitions As New SPRoleDefinitionCollection
    ''' <summary>
    ''' Friend here, while SharePoint makes SPWeb.RoleAssignments public.
    ''' </summary>
    Friend RoleAssignments As New SPRoleAssignmentCollection
    Public AllowUnsafeUpdates As Boolean

    Friend Sub New(ByVal site As SiteData, ByVal parent As SPWeb, ByVal name As String)
        mSite = site
        mName = name
        If parent Is Nothing Then
            mServerRelativeUrl = "/"
        Else
            mServerRelativeUrl = (parent.ServerRelativeUrl.TrimEnd("/"c) & "/" & name)
        End If
        mLists = New SPListCollection(Me)
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property
    Public ReadOnly Property ServerRelativeUrl() As String
        Get
            Return mServerRelativeUrl
        End Get
    End Property
    Public ReadOnly Property Url() As String
        Get
            Return mSite.Url & mServerRelativeUrl.TrimEnd("/"c)
        End Get
    End Property
    Public ReadOnly Property Site() As SPSite
        Get
            Return New SPSite(mSite)
        End Get
    End Property
    Public ReadOnly Property Lists() As SPListCollection
        Get
            Return mLists
        End Get
    End Property
    Public ReadOnly Property Files() As SPFileCollection
        Get
            Return New SPFileCollection(Me)
        End Get
    End Property
    ''' <summary>
    ''' Gives the same collection as SiteUsers, while SharePoint keeps AllUsers and SiteUsers as two
    ''' different sets of users.
    ''' </summary>
    Public ReadOnly Property AllUsers() As SPUserCollection
        Get
            Return mSite.Users
        End Get
    End Property
    Public ReadOnly Property SiteUsers() As SPUserCollection
        Get
            Return mSite.Users
        End Get
    End Property
    Public ReadOnly Property RoleDefinitions() As SPRoleDefinitionCollection
        Get
            Return mRoleDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Finds the list and the path below its root folder that a URL points to. The URL is
    ''' absolute, server-relative (leading "/") or relative to this web. list is Nothing when no
    ''' list of the site holds the URL.
    ''' </summary>
    Friend Sub Locate(ByVal url As String, ByRef list As SPList, ByRef path As String)
        Dim web As SPWeb = Me
        Dim rest As String = url
        If url.Contains("://") Then
            web = SPSite.WebOf(mSite, url)
            rest = url.Substring(Math.Min(web.Url.Length, url.Length))
        ElseIf url.StartsWith("/") Then
            web = SPSite.WebOf(mSite, mSite.Url & url)
            rest = url.Substring(Math.Min(web.ServerRelativeUrl.TrimEnd("/"c).Length, url.Length))
        End If
        rest = rest.Trim("/"c)
        list = Nothing
        path = ""
        For Each candidate As SPList In web.Lists.mItems
            If Store.IsUnder(rest, candidate.RootFolder.Url) Then
                list = candidate
                path = rest.Substring(candidate.RootFolder.Url.Length).Trim("/"c)
            End If
        Next
    End Sub

    Public Function GetList(ByVal strUrl As String) As SPList
        Dim list As SPList = Nothing
        Locate(strUrl, list, "")
        If list Is Nothing Then Throw New IO.FileNotFoundException("No list at " & strUrl)
        Return list
    End Function
    Public Function GetFolder(ByVal strUrl As String) As SPFolder
        Dim list As SPList = Nothing, path As String = ""
        Locate(strUrl, list, path)
        Return New SPFolder(list, path, strUrl)
    End Function
    Public Function GetFile(ByVal strUrl As String) As SPFile
        Dim list As SPList = Nothing, path As String = ""
        Locate(strUrl, list, path)
        ' A URL outside every list throws here, while SharePoint's SPWeb.GetFile returns an SPFile
        ' whose Exists is false.
        If list Is Nothing Then Throw New IO.FileNotFoundException("No file at " & strUrl)
        Return New SPFile(list, list.FindRow(path))
    End Function

    ''' <summary>
    ''' Does nothing in this stub, unlike SharePoint, where SPWeb.Dispose frees the resources behind
    ''' the web object.
    ''' </summary>
    Public Sub Dispose()
    End Sub
End Class

Public Class SPUser
    Public ReadOnly ID As Integer
    Public ReadOnly Name As String
    Public ReadOnly LoginName As String
    Public ReadOnly Email As String
    Public ReadOnly Notes As String
    Friend Sub New(ByVal id As Integer, ByVal name As String, ByVal loginName As String, ByVal email As String, ByVal notes As String)
        Me.ID = id
        Me.Name = name
        Me.LoginName = loginName
        Me.Email = email
        Me.Notes = notes
    End Sub
End Class

Public Class SPUserCollection
    Private mUsers As New List(Of SPUser)
    Friend Sub Add(ByVal user As SPUser)
        mUsers.Add(user)
    End Sub
    Friend Function Find(ByVal id As Integer) As SPUser
        Return mUsers.Find(Function(u) u.ID = id)
    End Function
    Public Function GetByID(ByVal id As Integer) As SPUser
        Dim user As SPUser = Find(id)
        If user Is Nothing Then Throw New SPException("User cannot be found: " & id)
        Return user
    End Function
End Class

Public Class SPRoleDefinition
    Public ReadOnly Type As SPRoleType
    Friend Sub New(ByVal type As SPRoleType)
        Me.Type = type
    End Sub
End Class

Public Class SPRoleDefinitionCollection
    Private mDefinitions As New Dictionary(Of SPRoleType, SPRoleDefinition)
    Public Function GetByType(ByVal roleType As SPRoleType) As SPRoleDefinition
        If roleType = SPRoleType.None Then Throw New ArgumentException("No role definition has the type None.")
        If Not mDefinitions.ContainsKey(roleType) Then mDefinitions(roleType) = New SPRoleDefinition(roleType)
        Return mDefinitions(roleType)
    End Function
End Class

Public Class SPRoleDefinitionBindingCollection
    Inherits List(Of SPRoleDefinition)
End Class

Public Class SPRoleAssignment
    Public ReadOnly Member As SPUser
    Public ReadOnly RoleDefinitionBindings As New SPRoleDefinitionBindingCollection
    Public Sub New(ByVal loginName As String, ByVal email As String, ByVal name As String, ByVal notes As String)
        Member = New SPUser(0, name, loginName, email, notes)
    End Sub
    Friend Sub New(ByVal user As SPUser)
        Member = user
    End Sub
End Class

Public Class SPRoleAssignmentCollection
    Implements IEnumerable
    Private mItems As New List(Of SPRoleAssignment)
    Friend Sub New()
    End Sub
    Friend Sub New(ByVal source As SPRoleAssignmentCollection)
        mItems.AddRange(source.mItems)
    End Sub
    Public Sub Add(ByVal roleAssignment As SPRoleAssignment)
        mItems.Add(roleAssignment)
    End Sub
    Public Sub Remove(ByVal index As Integer)
        mItems.RemoveAt(index)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return mItems.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As SPRoleAssignment
        Get
            Return mItems(index)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mItems.GetEnumerator()
    End Function
End Class
