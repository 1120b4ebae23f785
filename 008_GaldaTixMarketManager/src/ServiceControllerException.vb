''' <summary>
''' Serializable exception that carries only a message text.
''' </summary>
<Serializable()> _
Public Class ServiceControllerException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub


End Class
