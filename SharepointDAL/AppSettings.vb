''' <summary>
''' Settings shared through Agent._AppSettings. No setting is defined yet.
''' </summary>
Public Class AppSettings
End Class
