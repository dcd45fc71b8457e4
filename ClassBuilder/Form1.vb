' Generates Visual Basic source for a class that mirrors a SharePoint list and shows it in the
' text box. It opens the site and subsite named on the form, reads the list's fields, and writes
' one member per field. The dropdown's index picks the member style, and the form load sets it to
' 0 so a style is chosen before the button is clicked. A helper copies a list item collection into
' a DataTable.
Imports Microsoft.SharePoint

Public Class Form1
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        BuildClass()
    End Sub

    Public Sub BuildClass()
        Me.ClassBuilder(SiteURL.Text, SubSite.Text, ListName.Text, ViewName.Text)
    End Sub

    Public Sub ClassBuilder(ByVal SiteUrl As String, ByVal SubSite As String, ByVal ListName As String, ByVal ViewName As String)
        ' Holds one double-quote character, because "" inside a VB literal is an escaped quote. It
        ' wraps CAML attribute values and the string literals written into the generated code.
        Dim vQ As String = """"
        Dim sqlxml As String = ""
        Dim query As New SPQuery
        Dim wf As SPField

        Dim vCode As String = ""
        Dim vInterfaceMode As String = ""

        ' The CAML selects items whose ID field is null, and RowLimit below caps the result at one
        ' item.
        sqlxml &= "<Query>"
        sqlxml &= "<Where>"
        sqlxml &= "<IsNull>"
        sqlxml &= "<FieldRef Name=" & vQ & "ID" & vQ & "/>"
        sqlxml &= "</IsNull>"
        sqlxml &= "</Where>"
        sqlxml &= "</Query>"

        Dim oSite As New SPSite(SiteUrl)
        Dim oRoot As SPWeb = oSite.RootWeb
        Dim oWeb As SPWeb = oSite.AllWebs(SubSite)

        MsgBox(SiteUrl & vbNewLine & oRoot.Url & vbNewLine & SubSite)

        Dim oMyList As SPList = oWeb.Lists(ListName)
        Dim itemCollection As SPListItemCollection

        query.Query = sqlxml
        query.RowLimit = 1
        itemCollection = oMyList.GetItems(query)

        ' Spaces become underscores, so a list titled "Sales Orders" gives the class name
        ' Sales_Orders. Field member names are built the same way.
        Dim vClassName As String = Replace(oMyList.Title, " ", "_")

        vCode += "'------------------------------------------------------------------------------" & vbNewLine
        vCode += "' Class Definition for Sharepoint List: " & oMyList.Title & vbNewLine
        vCode += "' Site   : " & oWeb.Url & vbNewLine

        vCode += "' Date   :" & DateAndTime.Now.Date.ToShortDateString & vbNewLine
        vCode += "' Author :" & vbNewLine
        vCode += "'------------------------------------------------------------------------------" & vbNewLine

        vCode += "Public Class " & vClassName & vbNewLine
        vCode += "       Inherits SharepointDAL.List" & vbNewLine

        ' If the index is outside 0 to 4, no members are written and vInterfaceMode stays empty.
        Select Case cbBuildOption.SelectedIndex
            Case 0, 1, 2, 3
                ' Options 0 and 1 write Public members, 2 and 3 Private ones; 1 and 3 set the
                ' Field's properties in a With block instead of its constructor.
                Dim vAccess As String = IIf(cbBuildOption.SelectedIndex < 2, "Public", "Private")
                vInterfaceMode = "InterfaceMode." & vAccess

                For Each wf In oMyList.Fields
                    With wf
                        ' Keeps fields the list added itself, plus the built-in ID and Title
                        ' fields, and skips the other inherited fields.
                        If Not .FromBaseType Or .InternalName = "ID" Or .InternalName = "Title" Then
                            ' Even indexes pass title, internal name and type to the Field
                            ' constructor. Odd indexes set the same three values in a With
                            ' initializer.
                            If cbBuildOption.SelectedIndex Mod 2 = 0 Then
                                ' For example, a DateTime field titled "Due Date" with internal
                                ' name DueDate yields: Public Due_Date as New
                                ' SharepointDAL.Field("Due Date","DueDate",
                                ' SharepointDAL.SPFieldType.DateTime).
                                vCode += "   " & vAccess & " " & Replace(.Title, " ", "_") & " as New SharepointDAL.Field(" & vQ & .Title & vQ & "," & vQ & .InternalName & vQ & ", SharepointDAL.SPFieldType." & .TypeAsString & ")" & vbNewLine
                            Else
                                vCode += "   " & vAccess & " " & Replace(.Title, " ", "_") & " as New SharepointDAL.Field With {.Title = " & vQ & .Title & vQ & ", .InternalName = " & vQ & .InternalName & vQ & ", .Type = SharepointDAL.SPFieldType." & .TypeAsString & "}" & vbNewLine
                            End If
                        End If
                    End With
                Next

            Case 4
                vInterfaceMode = "InterfaceMode.Property"

                ' Option 4 makes two passes over the fields. The first writes a private backing
                ' field prefixed with p for each one. The second writes a property that reads and
                ' writes that backing field, so every backing field precedes every property.
                For Each wf In oMyList.Fields
                    With wf
                        If Not .FromBaseType Or .InternalName = "ID" Or .InternalName = "Title" Then
                            vCode += "   Private p" & Replace(.Title, " ", "_") & " as New SharepointDAL.Field(" & vQ & .Title & vQ & "," & vQ & .InternalName & vQ & ", SharepointDAL.SPFieldType." & .TypeAsString & ")" & vbNewLine
                        End If
                    End With
                Next
                For Each wf In oMyList.Fields
                    With wf
                        If Not .FromBaseType Or .InternalName = "ID" Or .InternalName = "Title" Then
                            Dim vName As String = Replace(.Title, " ", "_")
                            vCode += "   Property " & vName & " as SharepointDAL.Field" & vbNewLine
                            vCode += "       Get" & vbNewLine
                            vCode += "           " & vName & " = p" & vName & vbNewLine
                            vCode += "       End Get" & vbNewLine
                            vCode += "       Set(ByVal value As SharepointDAL.Field)" & vbNewLine
                            vCode += "           p" & vName & " = value" & vbNewLine
                            vCode += "       End Set" & vbNewLine
                            vCode += "   End Property" & vbNewLine
                        End If
                    End With
                Next

        End Select

        ' The generated constructor stores the list title as ListName and sets InterfaceMode to
        ' the mode picked above.
        vCode += "Sub New" & vbNewLine
        vCode += "   ListName=" & vQ & oMyList.Title & vQ & vbNewLine
        vCode += "   MyClass.InterfaceMode=" & vInterfaceMode & vbNewLine
        vCode += "End Sub" & vbNewLine
        vCode += "End Class" & vbNewLine
        vCode += vbNewLine


        TextBox1.Text = vCode
        ' Both objects are disposed only after the generated text has been built from the list.
        oWeb.Dispose()
        oSite.Dispose()

    End Sub

    ''' <summary>
    ''' Names the table after the first item's parent list and makes one column per field of that
    ''' item, keyed by internal name. Each item then becomes one row. An empty collection gives an
    ''' unnamed table with no columns or rows.
    ''' </summary>
    Private Function xCreateDataTableFromListItemCollection(ByVal itemCollection As SPListItemCollection) As DataTable

        Dim dt As New DataTable

        If itemCollection.Count > 0 Then
            dt.TableName = itemCollection.Item(0).ParentList.Title
        End If

        If itemCollection.Count > 0 Then
            Dim sp_col As SPField

            For Each sp_col In itemCollection.Item(0).Fields
                Dim dc As New DataColumn(sp_col.InternalName)
                dt.Columns.Add(dc)
            Next

            Dim item As SPListItem
            For Each item In itemCollection
                Dim dr As DataRow = dt.NewRow()
                Dim cfield As SPField

                For Each cfield In item.Fields
                    ' Any failure while reading or storing a value is ignored, so that cell stays
                    ' empty and the rest of the row is still filled.
                    Try
                        dr.Item(cfield.InternalName) = item.Item(cfield.InternalName)
                    Catch
                    End Try
                Next

                dt.Rows.Add(dr)
            Next
        End If
        Return dt
    End Function


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Index 0 selects Public members built through the Field constructor.
        cbBuildOption.SelectedIndex = 0
    End Sub
End Class
