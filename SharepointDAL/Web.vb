Imports Microsoft.SharePoint

''' <summary>
''' Opens a site and its root web, and creates lists on that web. Methods return 0 on success or
''' an error number, and report errors through SetError.
''' </summary>
Public Class Web
    Inherits BaseClass

    Public _SPSite As SPSite
    Public _SPWeb As SPWeb

    Public Function OpenWeb(ByVal SiteUrl As String) As Integer
        ResetError()
        Try
            _SPSite = New SPSite(SiteUrl)
            _SPWeb = _SPSite.RootWeb
        Catch ex As Exception
            SetError(ex, [Err].Number, "Web.OpenWeb", "SiteUrl = " & SiteUrl)
            Return [Err].Number
        End Try
        Return 0
    End Function

    Public Function CreateList(ByVal Title As String, ByVal Description As String, ByVal TemplateType As SPListTemplateType) As Integer
        ResetError()
        Try
            _SPWeb.Lists.Add(Title, Description, TemplateType)
        Catch ex As Exception
            SetError(ex, [Err].Number, "Web.CreateList", "Title = " & Title)
            Return [Err].Number
        End Try
        Return 0
    End Function
End Class
