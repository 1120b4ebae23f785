' Orders TreeNode objects by their Text, ignoring case, through both the generic and non-generic
' comparer interfaces.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Windows.Forms

Public NotInheritable Class TreeNodeNameComparer
    Implements System.Collections.Generic.IComparer(Of System.Windows.Forms.TreeNode)
    Implements System.Collections.IComparer

    Public Function Compare(ByVal x As System.Windows.Forms.TreeNode, ByVal y As System.Windows.Forms.TreeNode) As Integer Implements System.Collections.Generic.IComparer(Of System.Windows.Forms.TreeNode).Compare
        ' For example, "alpha" and "Alpha" compare as 0.
        Return String.Compare(x.Text, y.Text, True)
    End Function

    Public Function Compare1(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' The non-generic form casts both arguments, so passing anything other than a TreeNode
        ' throws InvalidCastException.
        Return Me.Compare(CType(x, System.Windows.Forms.TreeNode), CType(y, System.Windows.Forms.TreeNode))
    End Function
End Class
