' The SharePoint stand-in: the utility classes of Microsoft.SharePoint.Utilities that the project calls.
Imports System.Globalization
Imports System.Web

Namespace Utilities
    Public NotInheritable Class SPUtility
        Public Shared Function CreateISO8601DateTimeFromSystemDateTime(ByVal dtValue As Date) As String
            Return dtValue.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "Z"
        End Function
    End Class

    Public NotInheritable Class SPHttpUtility
        Public Shared Function HtmlEncodeAllowSimpleTextFormatting(ByVal str As String) As String
            ' Plain encoding; SharePoint's method keeps simple formatting like line breaks.
            Return HttpUtility.HtmlEncode(str)
        End Function
        Public Shared Function HtmlDecode(ByVal str As String) As String
            Return HttpUtility.HtmlDecode(str)
        End Function
    End Class
End Namespace
