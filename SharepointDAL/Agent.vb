' Exposes one shared AppSettings instance, created when Agent is first used.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls

Public Class Agent
    Public Shared _AppSettings As New AppSettings

End Class
