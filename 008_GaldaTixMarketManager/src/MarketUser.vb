''' <summary>
''' Holds a user as a code and a name that are read-only from outside, and stores a null name as
''' empty so ToString and CompareTo never see Nothing. Ordering uses the name alone with
''' culture-sensitive String.CompareTo, so two users with the same name but different codes compare
''' as 0. A null other sorts before this instance.
''' </summary>
Public Class MarketUser : Implements IComparable(Of MarketUser)

    Public Sub New(ByVal cod As Integer, ByVal name As String)
        Me.cod_Value = cod
        Me.name_Value = If(name, String.Empty)
    End Sub

    Private cod_Value As Integer
    Public Property Cod() As Integer
        Get
            Return cod_Value
        End Get
        Private Set(ByVal value As Integer)
            cod_Value = value
        End Set
    End Property

    Private name_Value As String
    Public Property Name() As String
        Get
            Return name_Value
        End Get
        Private Set(ByVal value As String)
            name_Value = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Function CompareTo(ByVal other As MarketUser) As Integer Implements System.IComparable(Of MarketUser).CompareTo
        If other Is Nothing Then Return 1

        Return Name.CompareTo(other.Name)
    End Function

End Class
