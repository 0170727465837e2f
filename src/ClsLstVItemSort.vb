''' <summary>
''' Sort orders for the list of files.
''' </summary>
Public Class ClsLstVItemSort
    ''' <summary>
    ''' Orders two ListViewItems by the text of their sub-item at the column given.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements System.Collections.IComparer
        Private Colonne As Integer

        Public Sub New(ByVal Colonne As Integer)
            Me.Colonne = Colonne
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return String.Compare(CType(x, ListViewItem).SubItems(Colonne).Text, CType(y, ListViewItem).SubItems(Colonne).Text)
        End Function
    End Class
End Class
