' The SharePoint stand-in: lookup and user values in the "<id>;#<text>" form of SharePoint Server.

Public Class SPFieldLookupValue
    Public LookupId As Integer
    Public LookupValue As String
    Public Sub New(ByVal lookupId As Integer, ByVal lookupValue As String)
        Me.LookupId = lookupId
        Me.LookupValue = lookupValue
    End Sub
    Public Sub New(ByVal fieldValue As String)
        Dim parts() As String = Split(fieldValue, ";#", 2)
        LookupId = CInt(parts(0))
        If parts.Length > 1 Then LookupValue = parts(1) Else LookupValue = ""
    End Sub
    Public Overrides Function ToString() As String
        Return LookupId & ";#" & LookupValue
    End Function
End Class

Public Class SPFieldLookupValueCollection
    Inherits List(Of SPFieldLookupValue)
    ''' <summary>"1;#Milano;#2;#Roma", the form of several values.</summary>
    Public Overrides Function ToString() As String
        Return String.Join(";#", Me)
    End Function
End Class

Public Class SPFieldUserValue
    Inherits SPFieldLookupValue
    Private mWeb As SPWeb
    Public Sub New(ByVal web As SPWeb, ByVal fieldValue As String)
        MyBase.New(fieldValue)
        mWeb = web
    End Sub
    ''' <summary>The site user with LookupId, or Nothing when the site has none.</summary>
    Public ReadOnly Property User() As SPUser
        Get
            Return mWeb.SiteUsers.Find(LookupId)
        End Get
    End Property
End Class

Public Class SPFieldUserValueCollection
    Inherits List(Of SPFieldUserValue)
    Public Overrides Function ToString() As String
        Return String.Join(";#", Me)
    End Function
End Class
