' Turns filter and sort settings into CAML text for SharePoint list queries. OrderByFields
' collects OrderByField entries and renders the OrderBy element. WhereFields holds WhereField
' conditions, and WhereFieldsGroup chains several WhereFields, each joined to the groups after it
' by its own LogicOperator. CAMLQuery.BuildCAMLQueryString walks the groups and sorts each group's
' conditions by LogicOperator into runs. It renders each run with BuildCAMLBlock, nests runs and
' groups in And/Or tags, and appends the OrderBy text. Building changes its inputs: the last
' group's LogicOperator becomes None, every group is reordered in place, and bound conditions read
' their control when the text is built.
Imports System.Collections

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities.SPUtility
#Region " OrderBy "
''' <summary>
''' Elements are stored untyped, but BuildCAMLOrderBy casts each one to OrderByField, so only
''' OrderByField objects may be kept here; both Add methods wrap a Field and return the ArrayList
''' index.
''' </summary>
Public Class OrderByFields : Inherits ArrayList
    Public Function Add(ByVal Field As Field) As Integer
        Dim oOrderByField As New OrderByField
        With oOrderByField
            .Field = Field
            .Ascending = True
        End With
        Return MyBase.Add(oOrderByField)
    End Function
    Public Function Add(ByVal Field As Field, ByVal Ascending As Boolean) As Integer
        Dim oOrderByField As New OrderByField
        With oOrderByField
            .Field = Field
            .Ascending = Ascending
        End With
        Return MyBase.Add(oOrderByField)
    End Function
    ''' <summary>
    ''' Emits one FieldRef per entry in the order added. Example: Title ascending and Created
    ''' descending give &lt;OrderBy&gt;&lt;FieldRef Name="Title" Ascending="TRUE"/&gt;&lt;FieldRef
    ''' Name="Created" Ascending="FALSE"/&gt;&lt;/OrderBy&gt;, with TRUE and FALSE coming from the
    ''' upper-cased Boolean text.
    ''' </summary>
    Public Function BuildCAMLOrderBy() As String
        Dim oOrderByField As OrderByField
        Dim oEnumerator As IEnumerator
        Dim sXML As String = ""
        Dim sDobleQ As String = """"
        oEnumerator = Me.GetEnumerator
        Do While oEnumerator.MoveNext
            oOrderByField = DirectCast(oEnumerator.Current, SharepointDAL.OrderByField)
            sXML &= "<FieldRef Name=" & sDobleQ & oOrderByField.Field.InternalName & sDobleQ & " Ascending=" & sDobleQ & oOrderByField.Ascending.ToString.ToUpper & sDobleQ & "/>"
        Loop
        ' An empty collection yields an empty string rather than an empty OrderBy element, so
        ' BuildCAMLQueryString can append the result unconditionally.
        If sXML <> "" Then
            sXML = "<OrderBy>" & sXML & "</OrderBy>"
        End If
        Return sXML
    End Function
End Class
''' <summary>
''' One sort key; a new instance sorts ascending until Ascending is set.
''' </summary>
Public Class OrderByField
    Public Property Field() As SharepointDAL.Field
        Get
            Return mField
        End Get
        Set(ByVal Value As Field)
            mField = Value
        End Set
    End Property
    Private mField As Field
    Public Property Ascending() As System.Boolean
        Get
            Return mAscending
        End Get
        Set(ByVal Value As System.Boolean)
            mAscending = Value
        End Set
    End Property
    Private mAscending As Boolean = True
End Class
#End Region

#Region " Filters "
''' <summary>
''' Each entry is a WhereFields group; BuildCAMLQueryString joins a group to all groups after it
''' with that group's LogicOperator, and resets the last group's operator to None.
''' </summary>
Public Class WhereFieldsGroup : Inherits CollectionBase
    Public Function Add(ByVal Fields As WhereFields) As Integer
        Return MyBase.List.Add(Fields)
    End Function
    ''' <summary>
    ''' Unlike the one-argument Add, this overwrites the group's LogicOperator and returns True
    ''' instead of the new index.
    ''' </summary>
    Public Function Add(ByVal Fields As WhereFields, ByVal LogicOperator As LogicOperator) As Boolean
        Fields.LogicOperator = LogicOperator
        MyBase.List.Add(Fields)
        Return True
    End Function
    ''' <summary>
    ''' Casts the stored entry back to WhereFields; an index outside 0 to Count - 1 raises the
    ''' list's out-of-range exception.
    ''' </summary>
    Public Function Items(ByVal Index As Integer) As WhereFields
        Return CType(MyBase.List.Item(Index), WhereFields)
    End Function
End Class
''' <summary>
''' One condition: a Field, a comparison, a value and the LogicOperator that decides which run of
''' its group it lands in after sorting.
''' </summary>
Public Class WhereField
    Public Property Field() As Field
        Get
            Return mField
        End Get
        Set(ByVal Value As Field)
            mField = Value
        End Set
    End Property
    Private mField As Field
    Public Property ComparisionOperator() As ComparisionOperator
        Get
            Return mComparisionOperator
        End Get
        Set(ByVal Value As ComparisionOperator)
            mComparisionOperator = Value
        End Set
    End Property
    Private mComparisionOperator As ComparisionOperator
    ''' <summary>
    ''' While mUseBoundControl is True, the getter reads the named property of BoundControl by late
    ''' binding on each call, so the query text reflects the control's content at build time; a
    ''' value assigned here is stored but not returned in that case.
    ''' </summary>
    Public Property Value() As Object
        Get
            ' A condition added by AddBoundControl reads its value from the control.
            If mUseBoundControl Then Return CallByName(mBoundControl, mPropertyName, CallType.Get)
            Return mValue
        End Get
        Set(ByVal Value As Object)
            mValue = Value
        End Set
    End Property
    Private mValue As Object
    Public Property LogicOperator() As LogicOperator
        Get
            Return mLogicOperator
        End Get
        Set(ByVal Value As LogicOperator)
            mLogicOperator = Value
        End Set
    End Property
    Private mLogicOperator As LogicOperator
    ''' <summary>
    ''' Assigning BoundControl and PropertyName directly does not switch Value over to the control;
    ''' only AddBoundControl sets mUseBoundControl.
    ''' </summary>
    Public Property BoundControl() As Object
        Get
            Return mBoundControl
        End Get
        Set(ByVal Value As Object)
            mBoundControl = Value
        End Set
    End Property
    Private mBoundControl As Object
    Public Property PropertyName() As String
        Get
            Return mPropertyName
        End Get
        Set(ByVal Value As String)
            mPropertyName = Value
        End Set
    End Property
    Private mPropertyName As String = ""
    ''' <summary>
    ''' Set only by AddBoundControl, which leaves Value to the control's property.
    ''' </summary>
    Friend mUseBoundControl As Boolean = False
End Class
''' <summary>
''' Conditions of one group. BuildCAMLQueryString sorts this list in place by LogicOperator, so the
''' order of conditions may change after a build.
''' </summary>
Public Class WhereFields : Inherits ArrayList

    Public Property OrdinalPosition() As System.Int32
        Get
            Return Me.mOrdinalPosition
        End Get
        Set(ByVal Value As System.Int32)
            Me.mOrdinalPosition = Value
        End Set
    End Property
    Private mOrdinalPosition As Int32
    Public Property GroupName() As System.String
        Get
            Return Me.mGroupName
        End Get
        Set(ByVal Value As System.String)
            Me.mGroupName = Value
        End Set
    End Property
    Private mGroupName As String
    ''' <summary>
    ''' Joins this group to the groups after it; BuildCAMLQueryString opens this operator's tag
    ''' before the group's conditions and closes it after the last group.
    ''' </summary>
    Public Property LogicOperator() As SharepointDAL.LogicOperator
        Get
            Return mLogicOperator
        End Get
        Set(ByVal Value As SharepointDAL.LogicOperator)
            mLogicOperator = Value
        End Set
    End Property
    Private mLogicOperator As LogicOperator
    ''' <summary>
    ''' Returns False instead of throwing if the list rejects the new condition; the Value given
    ''' here is used as is at build time.
    ''' </summary>
    Public Overloads Function Add(ByVal Field As SharepointDAL.Field, ByVal ComparisionOperator _
        As ComparisionOperator, ByVal Value As Object, ByVal LogicOperator As LogicOperator) As Boolean
        Dim oWhereField As New WhereField
        With oWhereField
            .Field = Field
            .LogicOperator = LogicOperator
            .ComparisionOperator = ComparisionOperator
            .Value = Value
        End With
        Try
            MyBase.Add(oWhereField)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Leaves ComparisionOperator at its default, Equals, and Value at Nothing, and copies the
    ''' group's current LogicOperator. Set Value before building unless the operator is IsNull or
    ''' IsNotNull, since BuildCAMLBlock calls ToString on it.
    ''' </summary>
    Public Overloads Function Add(ByVal Field As SharepointDAL.Field) As Integer
        Dim oWhereField As New WhereField
        With oWhereField
            .Field = Field
            .LogicOperator = Me.LogicOperator
        End With
        Return MyBase.Add(oWhereField)
    End Function
    ''' <summary>
    ''' Records the control and property name instead of a value, so Value is read from the control
    ''' each time the condition is rendered.
    ''' </summary>
    Public Function AddBoundControl(ByVal Field As SharepointDAL.Field, ByVal ComparisionOperator As ComparisionOperator, ByVal BoundControl As Object, ByVal PropertyName As String, ByVal LogicOperator As LogicOperator) As Boolean
        Dim oWhereField As New WhereField
        With oWhereField
            .Field = Field
            .LogicOperator = LogicOperator
            .ComparisionOperator = ComparisionOperator
            .BoundControl = BoundControl
            .PropertyName = PropertyName
            .mUseBoundControl = True
        End With
        Try
            MyBase.Add(oWhereField)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
#End Region

#Region " CAMLQuery "
''' <summary>
''' The two collections are public, so callers fill them directly and call Clear to reuse the
''' instance.
''' </summary>
Public Class CAMLQuery
    Public WhereFieldsGroup As New WhereFieldsGroup
    Public OrderByFields As New OrderByFields
    ''' <summary>
    ''' Indexed by CInt(LogicOperator). None maps to an empty string, so an operator of None adds no
    ''' tag; cLogicsOperators holds the matching closing tags at the same positions.
    ''' </summary>
    Private sLogicsOperators() As String = {"", "<And> ", "<Or>"}
    ''' <summary>
    ''' Indexed by CInt(ComparisionOperator), so the entry order must follow the enum. None, the
    ''' twelfth value, maps to an empty tag, and cComparisionOperators mirrors this array with
    ''' closing tags.
    ''' </summary>
    Private sComparisionOperators() As String = {"<Eq>", "<Gt>", "<Lt>", "<Geq>", "<Leq>", "<Neq> ", "<IsNotNull>", "<IsNull>", "<BeginsWith>", "<Contains>", "<DateRangesOverlap>", ""}
    Private cLogicsOperators() As String = {"", "</And>", "</Or>"}
    Private cComparisionOperators() As String = {"</Eq>", "</Gt>", "</Lt>", "</Geq>", "</Leq>", "</Neq> ", "</IsNotNull>", "</IsNull>", "</BeginsWith>", "</Contains>", "</DateRangesOverlap>", ""}
    Public ReadOnly Property SQLWhereStmt() As String
        Get
            Dim sStmt As String = ""
            Return sStmt
        End Get
    End Property
    Public Sub Clear()
        Me.WhereFieldsGroup.Clear()
        Me.OrderByFields.Clear()
    End Sub
    ''' <summary>
    ''' Resolves the Value Type attribute. A field whose Type is Invalid must have its underlying
    ''' SPField set, since the rendering type name is read from it; both branches of the Select give
    ''' Text, so such a field renders as Text.
    ''' </summary>
    Private Function GetFieldType(ByVal Field As Field) As SPFieldType
        If Field.Type = SPFieldType.Invalid Then
            Select Case Field._SPField.FieldTypeDefinition.BaseRenderingTypeName.ToUpper
                Case "TEXT"
                    Return SPFieldType.Text
                Case Else
                    Return SPFieldType.Text
            End Select
        Else
            Return Field.Type
        End If
    End Function
    ''' <summary>
    ''' Produces a Where element followed by any OrderBy text, with no enclosing Query element, or
    ''' just the OrderBy text when no group yields a filter.
    ''' </summary>
    Public Function BuildCAMLQueryString() As String
        Dim sQuery As String = ""
        Dim sFilter As String = ""
        Dim sSubFilter As String = ""
        Dim sAllFilters As String = ""
        Dim sCAMLStartFilter As String = "<Where>" & ControlChars.NewLine
        Dim sCAMLEndFilter As String = "</Where>" & ControlChars.NewLine
        Dim sOrderBy As String = ""

        Dim oWhereField As WhereField = Nothing
        Dim oCurrentWhereFields As New WhereFields
        Dim iOrdinalPosition As Integer = 0
        Dim iFieldOrdinalPosition As Integer = 0
        Dim sSelectedAndEndLogicalOperator As LogicOperator = LogicOperator.None
        Dim sSelectedEndLogicalOperator As LogicOperator = LogicOperator.None

        ' With no groups, the Where element is skipped. Otherwise the last group's LogicOperator
        ' is first forced to None on the caller's own object, so that group opens no tag and the
        ' closing loop below adds none for it.
        If Me.WhereFieldsGroup.Count Then
            'Position the AND at the total last point
            Me.WhereFieldsGroup.Items(Me.WhereFieldsGroup.Count - 1).LogicOperator = LogicOperator.None
            Dim oWhereFields As WhereFields
            Dim iWhereFieldsGroup As IEnumerator = Me.WhereFieldsGroup.GetEnumerator
            Do While iWhereFieldsGroup.MoveNext
                ' The sort below reorders the caller's list in place by the numeric LogicOperator
                ' value (None 0, AND 1, OR 2), making conditions with the same operator
                ' contiguous. An empty group is left as is and contributes only its logic tags.
                oWhereFields = CType(iWhereFieldsGroup.Current, WhereFields)
                'Try to sort by logic operator.
                Me.SortObjectCol(oWhereFields, 0, oWhereFields.Count - 1, "LogicOperator")
                ' iOrdinalPosition stays 0 throughout this method, so each group takes this branch
                ' and opens the tag of its own LogicOperator before its conditions.
                If iOrdinalPosition = 0 Then
                    sSelectedEndLogicalOperator = oWhereFields.LogicOperator
                    sFilter &= Me.sLogicsOperators(CInt(oWhereFields.LogicOperator))
                Else
                    If Not sSelectedEndLogicalOperator = oWhereFields.LogicOperator Then
                        sFilter &= Me.sLogicsOperators(CInt(oWhereFields.LogicOperator))
                    End If
                End If
                ' Per-group state is reset so that a run from one group never carries into the
                ' next.
                oCurrentWhereFields.Clear()
                iFieldOrdinalPosition = 0
                sSubFilter = ""
                Dim iWhereFields As IEnumerator = oWhereFields.GetEnumerator
                Do While iWhereFields.MoveNext
                    'Recorremos los campos que tienen el mismo logical operator
                    oWhereField = DirectCast(iWhereFields.Current, WhereField)

                    With oWhereField
                        ' The first condition fixes the operator of the first run.
                        If iFieldOrdinalPosition = 0 Then
                            sSelectedAndEndLogicalOperator = .LogicOperator
                        End If
                        If sSelectedAndEndLogicalOperator = .LogicOperator Then
                            oCurrentWhereFields.Add(oWhereField)
                        Else
                            ' The first block is appended bare. A later block and the text before
                            ' it go together inside the tags of that block's operator.
                            If Not sSubFilter = "" Then
                                sSubFilter = Me.sLogicsOperators(CInt(sSelectedAndEndLogicalOperator)) & sSubFilter & Me.BuildCAMLBlock(oCurrentWhereFields) & Me.cLogicsOperators(CInt(sSelectedAndEndLogicalOperator))
                            Else
                                sSubFilter &= Me.BuildCAMLBlock(oCurrentWhereFields)
                            End If
                            oCurrentWhereFields.Clear()
                            oCurrentWhereFields.Add(oWhereField)
                            sSelectedAndEndLogicalOperator = .LogicOperator
                        End If
                        ' At the last condition the open run is flushed. Example: A AND, B AND, C
                        ' OR keep that order after sorting. C closes the AND run, so sSubFilter
                        ' becomes <And> A B </And>; at C, the last, it becomes <Or><And> A B
                        ' </And> C </Or>, which reads (A and B) or C.
                        If iFieldOrdinalPosition = (oWhereFields.Count - 1) Then
                            If Not sSubFilter = "" Then
                                sSubFilter = Me.sLogicsOperators(CInt(.LogicOperator)) & sSubFilter & Me.BuildCAMLBlock(oCurrentWhereFields) & Me.cLogicsOperators(CInt(.LogicOperator))
                            Else
                                sSubFilter &= Me.BuildCAMLBlock(oCurrentWhereFields)
                            End If
                            oCurrentWhereFields.Clear()
                        End If

                    End With
                    iFieldOrdinalPosition += 1
                Loop
                sFilter &= sSubFilter
            Loop
            Dim sLogicOperator As String = ""
            ' Closes the groups' logic tags from last to first, which nests them to the right.
            ' Example: groups G1 (AND), G2 (AND) and G3 (reset to None) give <And> G1 <And> G2
            ' G3</And></And>.
            For i As Integer = Me.WhereFieldsGroup.Count - 1 To 0 Step -1
                sLogicOperator &= Me.cLogicsOperators(CInt(Me.WhereFieldsGroup.Items(i).LogicOperator))
            Next

            sFilter &= sLogicOperator
            ' The Trim check keeps a result of only whitespace from becoming an empty Where
            ' element.
            If Not sFilter.Trim = "" Then
                sAllFilters = sCAMLStartFilter & sFilter & sCAMLEndFilter
                sQuery = sAllFilters
            End If
        End If
        sOrderBy = Me.OrderByFields.BuildCAMLOrderBy
        sQuery &= sOrderBy
        Return sQuery
    End Function
    ''' <summary>
    ''' Renders one run of conditions that share a LogicOperator as left-nested CAML. For n
    ''' conditions it opens n - 1 tags of that operator, writes the first two conditions bare, puts
    ''' a closing tag before each later condition and adds one final closing tag. Example: three AND
    ''' conditions C1, C2, C3 give &lt;And&gt; &lt;And&gt; C1 C2 &lt;/And&gt; C3 &lt;/And&gt;; a
    ''' single condition gives just C1.
    ''' </summary>
    Private Function BuildCAMLBlock(ByVal FIlters As WhereFields) As String
        Dim oWhereField As WhereField
        Dim iFilter, iAddd As Integer
        Dim sFilters As String
        Dim oValue As Object
        Dim sDobleQ As String
        Dim bEqualFilterAdded As Boolean = False
        Dim sLogicOperator As LogicOperator
        sFilters = ""
        sDobleQ = """"
        For iFilter = 1 To FIlters.Count
            oWhereField = CType(FIlters.Item(iFilter - 1), WhereField)
            sLogicOperator = oWhereField.LogicOperator
            ' DateTime values are converted to ISO 8601 text with SPUtility before escaping; other
            ' values go through ToString. Value is read once per condition here, so a bound
            ' control's property is fetched once per render.
            If oWhereField.Field.Type = SPFieldType.DateTime Then
                oValue = CreateISO8601DateTimeFromSystemDateTime(oWhereField.Value)
            Else
                oValue = oWhereField.Value
            End If
            With oWhereField
                ' Each condition renders as the comparison tag and a FieldRef with its internal
                ' name. Except for IsNull and IsNotNull, it also gets a Value element whose type
                ' comes from GetFieldType and whose text is XML-escaped by SecurityElement.Escape.
                ' Example: Eq on a Text field Title with value a&b gives <Eq><FieldRef
                ' Name="Title"/><Value Type="Text">a&amp;b</Value></Eq>.
                If iFilter = 1 Then
                    sFilters &= Me.sComparisionOperators(CInt(.ComparisionOperator)) & "<FieldRef Name=" & sDobleQ & .Field.InternalName & sDobleQ & "/>"
                    Select Case .ComparisionOperator
                        Case SharepointDAL.ComparisionOperator.IsNotNull, SharepointDAL.ComparisionOperator.IsNull
                        Case Else
                            sFilters &= "<Value Type=" & sDobleQ & Me.GetFieldType(.Field).ToString & sDobleQ & ">" & System.Security.SecurityElement.Escape(oValue.ToString) & "</Value>"
                    End Select
                    sFilters &= Me.cComparisionOperators(CInt(.ComparisionOperator))
                ElseIf (iFilter Mod 2) = 0 And Not bEqualFilterAdded Then
                    sFilters &= Me.sComparisionOperators(CInt(.ComparisionOperator)) & "<FieldRef Name=" & sDobleQ & .Field.InternalName & sDobleQ & "/>"
                    Select Case .ComparisionOperator
                        Case SharepointDAL.ComparisionOperator.IsNotNull, SharepointDAL.ComparisionOperator.IsNull
                        Case Else
                            sFilters &= "<Value Type=" & sDobleQ & Me.GetFieldType(.Field).ToString & sDobleQ & ">" & System.Security.SecurityElement.Escape(oValue.ToString) & "</Value>"
                    End Select
                    sFilters &= Me.cComparisionOperators(CInt(.ComparisionOperator))
                    bEqualFilterAdded = True

                Else
                    ' From the third condition on, a closing tag precedes the condition, and iAddd
                    ' counts these so the final closing tags are not doubled.
                    iAddd += 1
                    sFilters &= Me.cLogicsOperators(CInt(.LogicOperator))
                    sFilters &= Me.sComparisionOperators(CInt(.ComparisionOperator)) & "<FieldRef Name=" & sDobleQ & .Field.InternalName & sDobleQ & "/>"
                    Select Case .ComparisionOperator
                        Case SharepointDAL.ComparisionOperator.IsNotNull, SharepointDAL.ComparisionOperator.IsNull
                        Case Else
                            sFilters &= "<Value Type=" & sDobleQ & Me.GetFieldType(.Field).ToString & sDobleQ & ">" & System.Security.SecurityElement.Escape(oValue.ToString) & "</Value>"
                    End Select
                    sFilters &= Me.cComparisionOperators(CInt(.ComparisionOperator))
                End If
            End With
        Next
        Dim sMainLogicOp As String
        Dim sEndLogixOP As String
        sMainLogicOp = ""
        sEndLogixOP = ""
        ' sLogicOperator holds the last condition's operator; within a run built by
        ' BuildCAMLQueryString all conditions share it.
        For iFilter = 1 To FIlters.Count - 1
            sMainLogicOp &= sLogicsOperators(CInt(sLogicOperator))
        Next
        For iFilter = 1 To FIlters.Count - iAddd - 1
            sEndLogixOP &= cLogicsOperators(CInt(sLogicOperator))
        Next

        ' The count above is 1 for two or more conditions and 0 for one, so at most one closing
        ' tag is appended here.
        If Not sEndLogixOP = "" Then
            sEndLogixOP = cLogicsOperators(CInt(sLogicOperator))
        End If

        sFilters = sMainLogicOp & sFilters & sEndLogixOP
        Return sFilters
    End Function
    '------------------
    'Helpers
    '-------------------
    Private Sub SortObjectCol(ByVal List As ArrayList, ByVal min As Integer, ByVal max As Integer, ByVal propName As String)
        ' Sorts List in place between min and max by a property read by name through late binding.
        ' It alternates a forward pass that carries larger values right with a backward pass that
        ' carries smaller values left, narrowing min and max after each pass. Example with
        ' LogicOperator values OR, AND, None: the forward pass gives AND, None, OR, the backward
        ' pass gives None, AND, OR, and the loop ends. A call with max below min, as for an empty
        ' list, does nothing.
        Dim ci, cj, ck As Integer
        Dim temp As Object
        While min < max                         ' Repeat until the array is sorted
            ci = min - 1                          ' Set the insertion pointer before element min
            cj = min + 1                          ' Set position of 2nd element in unsorted part
            While cj <= max                       ' Repeat untill insertion point is found
                ' Comparisons use late-bound Object operators, so the property values must support
                ' > and <; enum values compare by their numbers.
                If CallByName(List(cj - 1), propName, CallType.Get) > CallByName(List(cj), propName, CallType.Get) Then
                    temp = List(cj - 1)      ' Save the 1st element of the unsortd array
                    ck = cj                    ' Start shifting backward
                    Do
                        List(ck - 1) = List(ck) ' by moving the next value to the current
                        ck = ck + 1             ' and moving on to the preceding position
                        If ck > max Then Exit Do    ' until either we reach the end, or
                    Loop While CallByName(List(ck), propName, CallType.Get) < CallByName(temp, propName, CallType.Get)    ' find a value smaller than temp
                    List(ck - 1) = temp      ' Insert the temp value at this position in the array
                    ci = ck - 1             ' Redefine the boundary of the sorted array
                    cj = ck + 1             ' Insertion pointer for the new 1st element
                Else                          ' Else, no shifting necessary, so
                    cj = cj + 1             ' move the starting values of the unsorted region
                End If                        ' along so that it defines a smaller unsorted array
            End While                             ' when the unsorted region is 1 element long, end

            max = ci - 1                            ' Reset the boundary of the sorted region
            ci = max + 1                          ' Initialise the last unsorted element
            cj = max - 1                          ' Set the insertion pointer after element max
            While cj >= min                       ' Repeat until insertion point is reached
                If CallByName(List(cj + 1), propName, CallType.Get) < CallByName(List(cj), propName, CallType.Get) Then
                    temp = List(cj + 1)      ' Move the current element to temp
                    ck = cj                    ' Start shifting forward
                    Do
                        List(ck + 1) = List(ck) ' by moving the next value to the current
                        ck = ck - 1             ' and moving on to the succeeding position
                        If ck < min Then Exit Do    ' until either we reach the end, or
                    Loop While CallByName(List(ck), propName, CallType.Get) > CallByName(temp, propName, CallType.Get)    ' find a value greater than temp
                    List(ck + 1) = temp      ' Insert the temp value at this position in the array
                    ci = ck + 1             ' Redefine the boundary of the sorted array
                    cj = ck - 1             ' And reset the insertion pointer for the next time
                Else                          ' Else, no shifting necessary, so
                    cj = cj - 1             ' move on to the next value in the array until a shift is needed
                End If                        ' when cj < min, shifting is finished
            End While

            min = ci + 1                        ' Redefine boundary of unsorted array
        End While
    End Sub

End Class
#End Region
