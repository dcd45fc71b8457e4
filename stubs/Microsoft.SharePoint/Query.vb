' The SharePoint stand-in: SPQuery and the evaluation of its CAML over a list's stored items.

Public Class SPQuery
    Public Query As String = ""
    Public ViewAttributes As String = ""
    ''' <summary>Items per page; 0 means no limit.</summary>
    Public RowLimit As Integer
    Public ListItemCollectionPosition As SPListItemCollectionPosition
End Class

Friend Module Caml
    ''' <summary>
    ''' Filters with Where, sorts with OrderBy (else by ID), and returns the page that
    ''' ListItemCollectionPosition and RowLimit select, as a snapshot.
    ''' </summary>
    Friend Function Run(ByVal list As SPList, ByVal query As SPQuery) As SPListItemCollection
        Dim root As XElement
        Dim text As String = If(query.Query, "").Trim()
        Try
            root = XElement.Parse(If(text.StartsWith("<Query", StringComparison.OrdinalIgnoreCase), text, "<Query>" & text & "</Query>"))
        Catch ex As Xml.XmlException
            Throw New SPException("The query is not valid CAML: " & ex.Message)
        End Try
        Dim recursive As Boolean = If(query.ViewAttributes, "").IndexOf("Scope=""Recursive", StringComparison.OrdinalIgnoreCase) >= 0
        Dim rows As IEnumerable(Of ItemRow) = list.Rows.Where(Function(r) recursive OrElse r.Folder = "")
        Dim where As XElement = root.Element("Where")
        If where IsNot Nothing AndAlso where.HasElements Then
            CheckCount(where, 1)
            Dim condition As XElement = where.Elements().First()
            rows = rows.Where(Function(r) Test(list, condition, r)).ToList()
        End If
        Dim sorted As IOrderedEnumerable(Of ItemRow) = rows.OrderBy(Function(r) 0)
        Dim orderBy As XElement = root.Element("OrderBy")
        If orderBy IsNot Nothing Then
            For Each fieldRef As XElement In orderBy.Elements("FieldRef")
                Dim field As SPField = FieldOf(list, fieldRef)
                Dim key As Func(Of ItemRow, Object) = Function(r) field.ToComparable(Stored(r, field))
                If String.Equals(fieldRef.@Ascending, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                    sorted = sorted.ThenByDescending(key, Comparer.Instance)
                Else
                    sorted = sorted.ThenBy(key, Comparer.Instance)
                End If
            Next
        End If
        Dim all As List(Of ItemRow) = sorted.ThenBy(Function(r) r.ID).ToList()
        Dim start As Integer = If(query.ListItemCollectionPosition Is Nothing, 0, query.ListItemCollectionPosition.Start)
        Dim count As Integer = If(query.RowLimit > 0, query.RowLimit, Integer.MaxValue)
        Dim page As List(Of SPListItem) = all.Skip(start).Take(count).Select(Function(r) New SPListItem(list, r)).ToList()
        Dim nextPage As SPListItemCollectionPosition = Nothing
        If start + page.Count < all.Count Then nextPage = New SPListItemCollectionPosition(start + page.Count)
        Return New SPListItemCollection(list, page, nextPage)
    End Function

    ''' <summary>Throws unless element holds count elements and every And or Or below it exactly two.</summary>
    Private Sub CheckCount(ByVal element As XElement, ByVal count As Integer)
        If element.Elements().Count() <> count Then Throw New SPException("The CAML element " & element.Name.LocalName & " must hold " & count & " element(s): " & element.ToString())
        For Each child As XElement In element.Elements().Where(Function(c) c.Name.LocalName = "And" OrElse c.Name.LocalName = "Or")
            CheckCount(child, 2)
        Next
    End Sub

    Private Function Stored(ByVal row As ItemRow, ByVal field As SPField) As Object
        Dim value As Object = Nothing
        row.Values.TryGetValue(field.InternalName, value)
        Return value
    End Function

    Private Function FieldOf(ByVal list As SPList, ByVal fieldRef As XElement) As SPField
        Dim field As SPField = Nothing
        If fieldRef IsNot Nothing AndAlso fieldRef.@Name IsNot Nothing Then field = list.Fields.Find(fieldRef.@Name)
        If field Is Nothing Then Throw New SPException("One or more field types are not installed properly: " & If(fieldRef, New XElement("FieldRef")).ToString())
        Return field
    End Function

    Private Function Test(ByVal list As SPList, ByVal condition As XElement, ByVal row As ItemRow) As Boolean
        Dim op As String = condition.Name.LocalName
        Select Case op
            Case "And"
                Return condition.Elements().All(Function(c) Test(list, c, row))
            Case "Or"
                Return condition.Elements().Any(Function(c) Test(list, c, row))
        End Select
        Dim field As SPField = FieldOf(list, condition.Element("FieldRef"))
        Dim actual As Object = field.ToComparable(Stored(row, field))
        Dim isNull As Boolean = actual Is Nothing OrElse (TypeOf actual Is String AndAlso CStr(actual) = "")
        Select Case op
            Case "IsNull"
                Return isNull
            Case "IsNotNull"
                Return Not isNull
        End Select
        Dim valueElement As XElement = condition.Element("Value")
        If valueElement Is Nothing Then Throw New SPException("The condition " & op & " has no Value.")
        Dim expected As Object
        Try
            expected = field.ParseComparable(valueElement.Value)
        Catch ex As FormatException
            Throw New SPException("The value '" & valueElement.Value & "' does not fit the field " & field.InternalName & ".")
        End Try
        If op = "Neq" Then Return isNull OrElse Comparer.Instance.Compare(actual, expected) <> 0
        If isNull Then Return False
        Dim result As Integer = Comparer.Instance.Compare(actual, expected)
        Select Case op
            Case "Eq" : Return result = 0
            Case "Gt" : Return result > 0
            Case "Lt" : Return result < 0
            Case "Geq" : Return result >= 0
            Case "Leq" : Return result <= 0
            Case "BeginsWith" : Return CStr(actual).StartsWith(CStr(expected), StringComparison.OrdinalIgnoreCase)
            Case "Contains" : Return CStr(actual).IndexOf(CStr(expected), StringComparison.OrdinalIgnoreCase) >= 0
        End Select
        ' Any other operator ends here in an SPException, so Membership and DateRangesOverlap are
        ' rejected here, unlike SharePoint's CAML, which supports both.
        Throw New SPException("The CAML element " & op & " is not supported.")
    End Function

    ''' <summary>Orders values of one field: Nothing first, text without case, the rest by their own order.</summary>
    Private Class Comparer
        Implements IComparer(Of Object)
        Public Shared ReadOnly Instance As New Comparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer(Of Object).Compare
            If x Is Nothing OrElse y Is Nothing Then Return If(x Is Nothing, 0, 1) - If(y Is Nothing, 0, 1)
            If TypeOf x Is String OrElse TypeOf y Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
            Return DirectCast(x, IComparable).CompareTo(y)
        End Function
    End Class
End Module
