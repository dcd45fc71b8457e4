Imports Microsoft.SharePoint.Utilities


''' <summary>
''' Holds WhereFields groups; BuildCAMLQuery turns each group's fields into CAML Where blocks and
''' appends OrderByFields as the OrderBy part.
''' </summary>
Public Class xWhereFieldsGroup
    Inherits System.Collections.ArrayList

    Public OrderByFields As New OrderByFields

    ''' <summary>
    ''' These arrays are indexed by the LogicOperator and ComparisionOperator values. Keep the
    ''' entries in the same order as those enums, and keep each opening array aligned with its
    ''' closing array. Index 0 of the logic arrays is empty, so an operator of value 0 writes no
    ''' tag.
    ''' </summary>
    Private sLogicsOperators() As String = {"", "<And> ", "<Or>"}
    Private sComparisionOperators() As String = {"<Eq>", "<Gt>", "<Lt>", "<Geq>", "<Leq>", "<Neq> ", "<IsNotNull>", "<IsNull>", "<BeginsWith>", "<Contains>", "<DateRangesOverlap>", ""}

    Private cLogicsOperators() As String = {"", "</And>", "</Or>"}
    Private cComparisionOperators() As String = {"</Eq>", "</Gt>", "</Lt>", "</Geq>", "</Leq>", "</Neq> ", "</IsNotNull>", "</IsNull>", "</BeginsWith>", "</Contains>", "</DateRangesOverlap>", ""}


    Public ReadOnly Property SQLWhereStmt() As String
        Get
            Dim sqlWhere As String = ""
            Return sqlWhere
        End Get
    End Property


    Public Overloads Sub AddWhereFields(ByVal Fields As WhereFields, ByVal LogicOperator As LogicOperator)
        Fields.LogicOperator = LogicOperator
        MyBase.Add(Fields)
    End Sub


    ''' <summary>
    ''' The operator is overwritten on the passed object itself, not on a copy.
    ''' </summary>
    Public Overloads Sub AddWhereFields(ByVal Fields As WhereFields)
        'WhereFields is the top element
        Fields.LogicOperator = LogicOperator.None
        MyBase.Add(Fields)
    End Sub


    Public Function BuildCAMLQuery(ByRef CAMLQuery As String) As Boolean
        'Typical CAML query
        '<Where>
        '   <Or>
        '       <And>
        '           <Eq>
        '               <FieldRef Name="Field"/>
        '              <Value Type="Text/Choice/Boolean/Integer/DateTime">Value</Value>
        '          </Eq>
        '          <Eq>
        '              <FieldRef Name="Field3"/>
        '              <Value Type="Text/Choice/Boolean/Integer/DateTime">val</Value>
        '          </Eq>
        '      </And> 
        '      <Leq>
        '          <FieldRef Name="Field2"/>
        '           <Value Type="Integer">val</Value>
        '       </Leq>
        '   </Or>
        '</Where>
        '
        'Repeat the logic for the OrderBy items:
        '<OrderBy>
        '   <FieldRef Name="LastName" Ascending="False" />
        '</OrderBy>

        Dim whereField As WhereField

        Dim whereStmt As String = ""
        Dim WhereTag As String
        Dim EndWhereTag As String
        Dim prevLogicOperator As LogicOperator
        Dim orderBy As String = ""
        Dim TempFields As New WhereFields
        Dim GroupCount As Integer = 0

        prevLogicOperator = LogicOperator.None

        Dim X As WhereFields

        'CAML Where open and close tag
        WhereTag = "<Where>"
        EndWhereTag = "</Where>"

        For Each X In Me

            GroupCount = 0
            ' Each group's criteria are built apart, then joined to the groups before it.
            Dim groupsStmt As String = whereStmt
            whereStmt = ""

            ' Sorting by LogicOperator puts fields that share an operator next to each other, so
            ' the loop below sees each operator as one run. An empty group gives max -1, and the
            ' sort does nothing.
            SortObjectCol(X, 0, X.Count - 1, "LogicOperator")

            For Each whereField In X

                ' The first field of each group sets the operator that the rest of the group is
                ' compared against.
                If GroupCount = 0 Then
                    prevLogicOperator = whereField.LogicOperator
                End If


                If whereField.LogicOperator = prevLogicOperator Then
                    'Then add that CAML to a temporary string variable
                    TempFields.Add(whereField)
                Else

                    'Add the contents of the temporary content string to the main CAML string
                    If Not whereStmt = "" Then
                        ' The first block goes in bare. A later block and the statement before
                        ' it go together inside the tags of the current field's logic operator.
                        whereStmt = sLogicsOperators(whereField.LogicOperator) + whereStmt + BuildCAMLBlock(TempFields) + cLogicsOperators(whereField.LogicOperator)

                    Else

                        whereStmt += BuildCAMLBlock(TempFields)

                    End If

                    TempFields.Clear()
                    ' The field that broke the run starts the next run, with its operator.
                    TempFields.Add(whereField)
                    prevLogicOperator = whereField.LogicOperator

                End If

                'If last entry in x
                If GroupCount = X.Count - 1 Then
                    'Add the contents of the temporary content string to the main CAML string
                    If Not whereStmt = "" Then

                        whereStmt = sLogicsOperators(whereField.LogicOperator) + whereStmt + BuildCAMLBlock(TempFields) + cLogicsOperators(whereField.LogicOperator)

                    Else

                        whereStmt += BuildCAMLBlock(TempFields)

                    End If

                    ' This flush runs on the group's last field, so its final run is written and
                    ' nothing carries into the next group.
                    TempFields.Clear()

                End If

                GroupCount = GroupCount + 1


            Next

            ' The group's own LogicOperator joins it to the groups before it; the top group has None.
            If Not groupsStmt = "" And Not whereStmt = "" Then
                whereStmt = sLogicsOperators(X.LogicOperator) + groupsStmt + whereStmt + cLogicsOperators(X.LogicOperator)
            Else
                whereStmt = groupsStmt + whereStmt
            End If

        Next

        ' If no criteria were written, CAMLQuery keeps its incoming value and only the OrderBy
        ' text is appended to it.
        If Not whereStmt.Trim = "" Then

            CAMLQuery = WhereTag + whereStmt + EndWhereTag

        End If

        orderBy = Me.OrderByFields.BuildCAMLOrderBy
        CAMLQuery = CAMLQuery + orderBy

        'Always return true until more checking is added.
        BuildCAMLQuery = True
    End Function


    Private Function BuildCAMLBlock(ByVal FIlters As WhereFields) As String
        Dim QLogicOperator As LogicOperator
        Dim Content As String = ""
        Dim WhereField As WhereField
        Dim i As Integer
        Dim Value As Object
        Dim c As Integer = 0
        Dim findOR As Boolean = False
        Dim quote As String = """"

        For i = 1 To FIlters.Count
            WhereField = CType(FIlters.Item(i - 1), WhereField)

            QLogicOperator = WhereField.LogicOperator

            Select Case WhereField.Field.Type
                ' The cast to Date fails at run time unless a DateTime field's value converts to
                ' Date.
                Case Microsoft.SharePoint.SPFieldType.DateTime
                    'Value is of datetime type because the value type as assigned by the developer.
                    Value = SPUtility.CreateISO8601DateTimeFromSystemDateTime(CType(WhereField.Value, Date))
                Case Else
                    Value = WhereField.Value
            End Select

            'Read information from WhereField and form CAML query
            With WhereField
                'If item is the first WhereField
                If i = 1 Then
                    Content += sComparisionOperators(.ComparisionOperator)
                    Content += "<FieldRef Name=" + quote + .Field.InternalName + quote + "/>"

                    ' IsNull and IsNotNull take only the FieldRef and no Value element.
                    Select Case .ComparisionOperator
                        Case ComparisionOperator.IsNotNull, ComparisionOperator.IsNull


                        Case Else
                            ' Escape replaces XML special characters, so a value cannot break the
                            ' query markup.
                            Content += "<Value Type=" + quote + WhereField.Field.Type.ToString() + quote + ">" + System.Security.SecurityElement.Escape(Value.ToString()) + "</Value>"
                    End Select

                    Content += cComparisionOperators(.ComparisionOperator)

                    'If item is an even WhereField and has the same LogicOperator that its neighbour
                ElseIf i Mod 2 = 0 And findOR = False Then
                    Content += sComparisionOperators(.ComparisionOperator)
                    Content += "<FieldRef Name=" + quote + .Field.InternalName + quote + "/>"
                    Select Case .ComparisionOperator
                        Case ComparisionOperator.IsNotNull, ComparisionOperator.IsNull

                        Case Else
                            Content += "<Value Type=" + quote + WhereField.Field.Type.ToString() + quote + ">" + System.Security.SecurityElement.Escape(Value.ToString()) + "</Value>"
                    End Select
                    Content += cComparisionOperators(.ComparisionOperator)
                    findOR = True
                Else
                    ' c counts the fields whose logic tag was closed inline. The closing count
                    ' below relies on it.
                    c = c + 1
                    Content += cLogicsOperators(.LogicOperator)
                    Content += sComparisionOperators(.ComparisionOperator)
                    Content += "<FieldRef Name=" + quote + .Field.InternalName + quote + "/>"
                    Select Case .ComparisionOperator
                        Case ComparisionOperator.IsNotNull, ComparisionOperator.IsNull

                        Case Else
                            Content += "<Value Type=" + quote + WhereField.Field.Type.ToString() + quote + ">" + System.Security.SecurityElement.Escape(Value.ToString()) + "</Value>"
                    End Select
                    Content += cComparisionOperators(.ComparisionOperator)
                End If
            End With
        Next i

        Dim StartGr As String = ""
        Dim CloseGr As String = ""
        ' The opening tags use QLogicOperator, which is the last field's operator. Example: three
        ' And filters give "<And> <And> f1 f2 </And> f3 </And>". That is two opening tags here,
        ' one inline close before f3, and one trailing close.
        For i = 1 To FIlters.Count - 1
            StartGr += sLogicsOperators(QLogicOperator)
        Next



        For i = 1 To FIlters.Count - c - 1
            CloseGr += cLogicsOperators(QLogicOperator)
        Next

        ' Only one trailing close is needed, because the other closes were already written inline
        ' before each later field.
        If (CloseGr <> "") Then
            CloseGr = cLogicsOperators(QLogicOperator)
        End If

        Content = StartGr & Content & CloseGr

        Return Content
    End Function


    ' A Sub Procedure which accepts an ArrayList and other
    ' parameters for Min, Max and the Name of the property
    ' in the object that should be used for Sorting   

    Private Sub SortObjectCol(ByVal List As ArrayList, _
      ByVal min As Integer, _
      ByVal max As Integer, _
      ByVal propName As String)
        ' This is a two-way insertion sort over min..max inclusive. The forward pass shifts larger
        ' items right, the backward pass shifts smaller items left, and the bounds shrink after
        ' each pass. propName must name a readable property, because CallByName resolves it at run
        ' time.
        Dim ivar As Integer
        Dim jvar As Integer
        Dim gap As Integer = min - 1
        Dim temp As Object

        Do While min < max
            gap = min - 1
            ivar = min + 1
            Do While ivar <= max
                If CallByName(List(ivar - 1), propName, CallType.Get) > _
                   CallByName(List(ivar), propName, CallType.Get) Then
                    temp = List(ivar - 1)
                    jvar = ivar
                    Do
                        List(jvar - 1) = List(jvar)
                        jvar = jvar + 1
                    Loop While (jvar <= max) AndAlso (CallByName(List(jvar), _
                    propName, CallType.Get) < CallByName(temp, _
                    propName, CallType.Get))
                    List(jvar - 1) = temp
                    gap = jvar - 1
                    ivar = jvar + 1
                Else
                    ivar = ivar + 1
                End If
            Loop
            max = gap - 1
            gap = max + 1
            ivar = max - 1
            Do While ivar >= min
                If CallByName(List(ivar + 1), propName, CallType.Get) < _
                        CallByName(List(ivar), propName, CallType.Get) Then
                    temp = List(ivar + 1)
                    jvar = ivar
                    Do
                        List(jvar + 1) = List(jvar)
                        jvar = jvar - 1
                    Loop While (jvar >= min) AndAlso (CallByName(List(jvar), _
                                propName, CallType.Get) > CallByName(temp, _
                                propName, CallType.Get))
                    List(jvar + 1) = temp
                    gap = jvar + 1
                    ivar = jvar - 1
                Else
                    ivar = ivar - 1
                End If
            Loop
            min = gap + 1
        Loop
    End Sub
End Class
