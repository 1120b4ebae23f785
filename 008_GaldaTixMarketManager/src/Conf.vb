''' <summary>
''' Keeps the active base name as shared state and builds the service connection string from the
''' machine name and that base name. The string is built lazily and only rebuilt after the base name
''' changes.
''' </summary>
Public NotInheritable Class Conf
    Private Sub New()
    End Sub

    Private Shared cachedConnectionStringPartsChanged As Boolean
    Private Shared cachedServiceConnectionString As String = String.Empty
    Private Shared activeBaseNameValue As String = String.Empty
    Public Shared ReadOnly Property ServiceConnectionString() As String
        Get
            ' The flag starts False, so this returns the empty string until a base name different
            ' from the current one is assigned. Assigning the same value again never triggers a
            ' rebuild.
            If cachedConnectionStringPartsChanged Then
                cachedServiceConnectionString = Utils.BuildServiceConnectionString(Environment.MachineName, ActiveBaseName)
                cachedConnectionStringPartsChanged = False
            End If
            Return cachedServiceConnectionString
        End Get
    End Property

    Public Shared Property ActiveBaseName() As String
        Get
            Return activeBaseNameValue
        End Get
        Set(ByVal value As String)
            If value <> activeBaseNameValue Then
                activeBaseNameValue = value
                cachedConnectionStringPartsChanged = True
            End If
        End Set
    End Property

End Class
