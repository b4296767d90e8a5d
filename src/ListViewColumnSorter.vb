Imports System.Windows.Forms

''' <summary>
''' This class is an implementation of the 'IComparer' interface.
''' </summary>
Friend Class ListViewColumnSorter
    Implements IComparer
    ''' <summary>
    ''' Specifies the column to be sorted
    ''' </summary>
    Private _SortColumn As Integer
    ''' <summary>
    ''' Specifies the order in which to sort (i.e. 'Ascending').
    ''' </summary>
    Private _Order As SortOrder
    ''' <summary>
    ''' Index into each item's SubItems. Every item must have more subitems than this value, or
    ''' Compare throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Property [SortColumn]() As Integer
        Get
            Return _SortColumn
        End Get
        Set(value As Integer)
            _SortColumn = value
        End Set
    End Property
    Public Property Order() As SortOrder
        Get
            Return _Order
        End Get
        Set(value As SortOrder)
            _Order = value
        End Set
    End Property

    ''' <summary>
    ''' Class constructor.  Initializes various elements
    ''' </summary>
    Public Sub New()
        ' Initialize the column to '0'.
        SortColumn = 0

        ' Initialize the sort order to 'ascending'.
        Order = SortOrder.Ascending
    End Sub


    ''' <summary>
    ''' This method is inherited from the IComparer interface.  It compares the two objects passed.
    ''' </summary>
    ''' <param name="x">First object to be compared</param>
    ''' <param name="y">Second object to be compared</param>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' Descending only negates the ascending result. Equal texts stay 0 either way.
        Dim result As Integer

        ' Cast the objects to be compared to ListViewItem objects
        Dim listviewX As ListViewItem = DirectCast(x, ListViewItem)
        ' DirectCast throws InvalidCastException if the list holds anything other than
        ' ListViewItem.
        Dim listviewY As ListViewItem = DirectCast(y, ListViewItem)

        ' Compare the two items
        Dim str1 = listviewX.SubItems(SortColumn).Text
        Dim str2 = listviewY.SubItems(SortColumn).Text
        ' Culture-aware text comparison, so numbers sort as text. "10" comes before "9", and ""
        ' comes before any non-empty text.
        result = [String].Compare(str1, str2)

        ' Determine whether the sort order is descending.
        If Order = SortOrder.Descending Then
            ' Invert the value returned by String.Compare.
            result = -result
        End If

        ' Return the result of the comparison.
        Return result
    End Function
End Class
