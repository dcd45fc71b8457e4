''' <summary>
''' The ArrayList that typed collections such as Fields build on. T names the type of the
''' elements; the derived class gives the typed accessors.
''' </summary>
Public Class ArrayListBase(Of T) : Inherits ArrayList
End Class
