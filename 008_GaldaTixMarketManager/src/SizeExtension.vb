''' <summary>
''' Adds a DivideBy extension that divides both Size dimensions by an integer with truncating
''' integer division, rejecting zero.
''' </summary>
Module SizeExtension
    <System.Runtime.CompilerServices.Extension()> _
    Public Function DivideBy(ByVal sz As Size, ByVal value As Integer) As Size
        If value = 0 Then
            Throw New ArgumentOutOfRangeException("value", "value не может быть равным нулю")
        End If

        Return New Size(sz.Width \ value, sz.Height \ value)
    End Function
End Module
