Imports SharepointDAL

Public Class Form1
    Public Class TESTLIST
        Inherits List 'tutte le liste devono essere ereditate da sharepointDAL.List!!!
        Public Title As New SharepointDAL.Field("Title", "Title", SharepointDAL.SPFieldType.Text)
        Public _String As New SharepointDAL.Field("String", "String", SharepointDAL.SPFieldType.Text)
        Public Number As New SharepointDAL.Field("Number", "Number", SharepointDAL.SPFieldType.Number)
        Public DateTime As New SharepointDAL.Field("DateTime", "DateTime", SharepointDAL.SPFieldType.DateTime)
        Public ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter, True) 'ID è sempre e solo di sola lettura

        Public Sub New()
            ListName = "Shared Documents" 'ListName è il nome della lista in sharepoint
            InterfaceMode = SharepointDAL.InterfaceModeEnum.Public
            'Con questa modalità l'interfaccia della lista, ovvero i campi e le proprietà, si comporta come una collection e può essere direttamente bindata ad un controllo(ad esempio DataGridView)
            'Con l'altra modalità( List) la modifica dei valori della lista è di tipo tradizionale, con get e set sul database perchè cambiano in tempo reale.
            'DA NOTARE COME I VALORI DEI CAMPI SIANO RECUPERABILI ANCHE DOPO L'UPDATE. AD ES: Id.value, Numebr = numbervalue, etc...
        End Sub

    End Class


    Public Class SP_Sedi_Lavoro
        Inherits List
        Private Sede As New SharepointDAL.Field("Sede", "Title", SharepointDAL.SPFieldType.Text)
        Private ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter)

        Public Sub New()
            ListName = "Sedi Lavoro" 'ListName è il nome della lista in sharepoint
            InterfaceMode = SharepointDAL.InterfaceModeEnum.Private
        End Sub

        Public Sub UpdateItem(ByVal Item As X_Sedi_Lavoro)
            'Con questo metodo aggiorniamo una nostra sede di lavoro.
            _SPListItem = _SPListItemCollection.GetItemById(Item.ID)
            ' The item is looked up by Item.ID first, and the values set next are saved by
            ' Update(False).
            Me.ID.Value = Item.ID
            Me.Sede.Value = Item.Sede
            Update(False)

        End Sub

        Public Function GetItems() As C_Sedi_Lavoro

            Dim C As New C_Sedi_Lavoro
            C.Clear()  'permette di pulire e riusare la collection. Sarebbe un'idea non mettere troppe chiamate a GetItems, ma fare una GetItems, utilizzare i dati e poi 
            'una volta rifatta la getitem fare una c.clear e riprocessare i dati

            Me.MoveFirst()
            ' The loop reads the current row and then moves on, ItemsCount times. With no items it
            ' does not run, and an empty collection is returned.
            For i = 1 To Me.ItemsCount
                With C
                    Dim X As New X_Sedi_Lavoro With {.ID = CInt(Me.ID.Value), .Sede = CStr(Me.Sede.Value)}
                    .Add(X)
                End With
                Me.MoveNext()
            Next
            Return C
        End Function
    End Class

#Region "Example using collections"
    'Usa le collection della dll. Questo tipo di classe è gestito tramite l'ereditarietà e le classi custom supportano a 1 a 1 le notazioni delle proprietà delle liste in 
    'sharepoint.
    'ATTENZIONE E' INCOMPATIBILE CON IL DATAGRIDVIEW BINDATO SU UNA DATABLE! A questo tipo di oggetto, non si possono aggiungere item modificabili in tempo reale, 
    'poichè sono bindati solo in previsione di stampe ed estrazioni parziali dei dati.
    Public Class I_Sedi_Lavoro
        Inherits List
        Private _Sede As New SharepointDAL.Field("Sede", "Title", SharepointDAL.SPFieldType.Text)
        Private _ID As New SharepointDAL.Field("ID", "ID", SharepointDAL.SPFieldType.Counter)

        Public Property Sede() As String
            Get
                ' ToString throws if the field holds no value.
                Return _Sede.Value.ToString
            End Get
            Set(ByVal value As String)
                _Sede.Value = value
            End Set
        End Property

        Public Property ID() As Integer
            Get
                ' CInt of Nothing gives 0, so an empty ID reads as 0.
                Return CInt(_ID.Value)
            End Get
            Set(ByVal value As Integer)
                _ID.Value = value
            End Set
        End Property


        Public Sub New()
            InterfaceMode = SharepointDAL.InterfaceModeEnum.Private
            ListName = "Sedi Lavoro" 'ListName è il nome della lista in sharepoint
        End Sub

    End Class

    Public Class X_Sedi_Lavoro
        Private _Sede As String
        Private _ID As Integer

        Public Property Sede() As String
            Get
                ' This throws if Sede was never set.
                Return _Sede.ToString
            End Get
            Set(ByVal value As String)
                _Sede = value
            End Set
        End Property

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property
    End Class

    Public Class C_Sedi_Lavoro
        Inherits System.Collections.ObjectModel.Collection(Of X_Sedi_Lavoro)

        Public Function LoadAll() As System.Collections.Generic.IList(Of X_Sedi_Lavoro)
            ' This returns the collection's own inner list rather than a copy, so changes made
            ' through it change this collection.
            Return Items
        End Function
    End Class
#End Region
    Private SPweb As Microsoft.SharePoint.SPWeb
    Private SPSite As Microsoft.SharePoint.SPSite
    ''' <summary>
    ''' WithEvents is what connects myTestList_DataTableLoaded. All buttons share this one
    ''' instance.
    ''' </summary>
    Private WithEvents myTestList As New TESTLIST


    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim myWhereGroupField As New WhereFields

        ' This replaces the "Shared Documents" name set in the TESTLIST constructor.
        myTestList.ListName = "TestList"
        myTestList.Init("http://sharepoint.example", "")
        ' TextBox1 is the upper bound and TextBox2 the lower one. For example, 500 and 100 select
        ' Number from 100 to 500. If TextBox2 is greater than TextBox1, both conditions cannot
        ' hold, so nothing matches.
        myWhereGroupField.Add(myTestList.Number, ComparisionOperator.LessThanOrEqualTo, TextBox1.Text, LogicOperator.[AND])
        myWhereGroupField.Add(myTestList.Number, ComparisionOperator.GreaterThanOrEqualTo, TextBox2.Text, LogicOperator.[AND])
        ' Clearing runs before the new group is added, so each Load starts from this click's
        ' conditions only.
        myTestList.CAMLQuery.Clear()
        myTestList.CAMLQuery.WhereFieldsGroup.Add(myWhereGroupField, SharepointDAL.LogicOperator.[AND])

        myTestList.Paged = True

        myTestList.RowLimit = 0
        myTestList.IncludeLookUpValuesInDataTable = True

        myTestList.LoadAll()

        DataGridView1.DataSource = myTestList.GetDataTable()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Init is called only in Button2_Click, so Load must run before this, and the edits
        ' written back are those made in the grid bound there.
        MsgBox(myTestList.UpdateFromDataTable)
        MsgBox(myTestList.ErrorMessage)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SPSite = New Microsoft.SharePoint.SPSite("http://sharepoint.example")
        SPweb = SPSite.OpenWeb("")

    End Sub

    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The site and web opened in Form1_Load are released with the form.
        SPweb.Dispose()
        SPSite.Dispose()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'Creazione di una lista
        Dim oWeb As New Web
        oWeb.OpenWeb("Http://sharepoint.example")
        oWeb.CreateList("CiccioéPoll", "dfsdksòdskdòsk", Microsoft.SharePoint.SPListTemplateType.GenericList)
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'Inserimento batch

        For i As Integer = 30001 To 100000
            ' This uses the same myTestList that Load initialises, so Load must run first. The loop
            ' inserts 70,000 items (30001 to 100000), and each Update saves one item.
            myTestList.AddNew()
            myTestList.Title.Value = i.ToString
            myTestList._String.Value = "Item " & i.ToString

            myTestList.Number.Value = i
            myTestList.DateTime.Value = Now()
            myTestList.Update()
            ' DoEvents keeps the form responsive during the long loop, but it also lets other
            ' button clicks run in the middle of it, on the same myTestList.
            Application.DoEvents()

        Next

        MsgBox("Finit....")



    End Sub

    Private Sub myTestList_DataTableLoaded(ByRef Cancel As Boolean) Handles myTestList.DataTableLoaded

    End Sub
End Class
