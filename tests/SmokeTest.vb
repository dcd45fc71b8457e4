Public Class SmokeTest
    Private Class TestList
        Inherits SharepointDAL.List
        Public Number As New SharepointDAL.Field("Number", "Number", SharepointDAL.SPFieldType.Number)
        Public Sub New()
            ListName = "TestList"
        End Sub
    End Class
    <Fact>
    Public Sub LoadsTestList()
        Dim t As New TestList
        Assert.Equal(0, t.Init("http://sharepoint.example", ""))
        Assert.Equal(0, t.LoadAll())
        Assert.Equal(6, t.ItemsCount)
        Assert.Equal(50.0, t.Number.Value)
    End Sub
End Class
