' Orders ListViewGroup objects by their Header text using String.Compare; Ascending keeps that
' order, while Descending or any other SortOrder passed to the constructor reverses it.
Imports System.Collections
Imports System.Windows.Forms

Friend Class ListViewGroupSorter
    Implements IComparer

    Private order As SortOrder

    Public Sub New(ByVal theOrder As SortOrder)
        order = theOrder
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim result As Integer = String.Compare(CType(x, ListViewGroup).Header, CType(y, ListViewGroup).Header)

        ' If the order is Descending, multiply by -1.
        If order = SortOrder.Ascending Then
            Return result
        Else
            Return -result
        End If
    End Function

End Class
