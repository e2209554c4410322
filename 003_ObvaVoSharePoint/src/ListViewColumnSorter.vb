Imports System.Collections

''' <summary>
''' This class is an implementation of the 'IComparer' interface.
''' </summary>
Friend Class ListViewColumnSorter
    Implements IComparer

    ''' <summary>
    ''' Specifies the column to be sorted
    ''' </summary>
    Private ColumnToSort As Integer

    ''' <summary>
    ''' Specifies the order in which to sort (i.e. 'Ascending').
    ''' </summary>
    Private OrderOfSort As System.Windows.Forms.SortOrder

    ''' <summary>
    ''' Case insensitive comparer object
    ''' </summary>
    Private ObjectCompare As System.Collections.CaseInsensitiveComparer

    ''' <summary>
    ''' Class constructor.  Initializes various elements
    ''' </summary>
    Public Sub New()
        ' Initialize the column to '0'
        ColumnToSort = 0

        ' Initialize the sort order to 'none'
        OrderOfSort = SortOrder.None

        ' Initialize the CaseInsensitiveComparer object
        ObjectCompare = New CaseInsensitiveComparer()
    End Sub

    ''' <summary>
    ''' This method is inherited from the IComparer interface.  It compares the two objects passed using a case insensitive comparison.
    ''' </summary>
    ''' <param name="x">First object to be compared</param>
    ''' <param name="y">Second object to be compared</param>
    ''' <returns>The result of the comparison. 0 if equal, negative if 'x' is less than 'y' and positive if 'x' is greater than 'y'</returns>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' compareResult starts at 0 on every call. If the numeric or date branch fails to convert
        ' a cell, it stays 0 and the pair counts as equal.
        Dim compareResult As Integer
        ' Cast the objects to be compared to ListViewItem objects
        Dim varListItem1 As ListViewItem = DirectCast(x, ListViewItem)
        ' Each row is expected to be a ListViewItem with a subitem at ColumnToSort. In the text
        ' branch a missing subitem throws; in the other branches it is caught and gives 0.
        Dim varListItem2 As ListViewItem = DirectCast(y, ListViewItem)

        ' TypeOfSort is declared at the end of the class and starts as AlphaSort, so a new sorter
        ' compares as text until SortType is set.
        Select Case TypeOfSort
            Case enumSortType.AlphaSort
                ' Compare the two items
                compareResult = ObjectCompare.Compare(varListItem1.SubItems(ColumnToSort).Text, varListItem2.SubItems(ColumnToSort).Text)

            Case enumSortType.NumericSort
                Dim intNum1 As Integer
                Dim intNum2 As Integer

                Try
                    intNum1 = 0
                    ' An empty cell becomes Int32.MinValue, so blank cells sort before every
                    ' number when ascending.
                    If varListItem1.SubItems(ColumnToSort).Text = "" Then
                        intNum1 = Int32.MinValue
                    Else
                        ' Only a trailing " KB" is stripped, so "12 KB" becomes 12. Text such as
                        ' "1,2 MB" fails to convert and falls to the catch.
                        intNum1 = CType(varListItem1.SubItems(ColumnToSort).Text.Replace(" KB", ""), Integer)
                    End If

                    intNum2 = 0
                    If varListItem2.SubItems(ColumnToSort).Text = "" Then
                        intNum2 = Int32.MinValue
                    Else
                        intNum2 = CType(varListItem2.SubItems(ColumnToSort).Text.Replace(" KB", ""), Integer)
                    End If
                    ' The result comes from comparing, not subtracting, because Int32.MinValue
                    ' minus a positive number would overflow.
                    If intNum1 = intNum2 Then
                        compareResult = 0
                    Else
                        If intNum1 > intNum2 Then
                            compareResult = 1
                        Else
                            compareResult = -1
                        End If
                    End If
                Catch ex As Exception
                    ' Fehler abfangen
                End Try

            Case enumSortType.DateSort
                Dim date1 As Date
                Dim date2 As Date

                Try
                    date1 = Date.MinValue
                    ' An empty cell becomes Date.MinValue, so blank dates sort first when
                    ' ascending.
                    If varListItem1.SubItems(ColumnToSort).Text = "" Then
                        date1 = Date.MinValue
                    Else
                        ' Convert.ToDateTime parses with the current culture, so a cell must use
                        ' that culture's date format to compare by date.
                        date1 = Convert.ToDateTime(varListItem1.SubItems(ColumnToSort).Text)
                    End If

                    date2 = Date.MinValue
                    If varListItem2.SubItems(ColumnToSort).Text = "" Then
                        date2 = Date.MinValue
                    Else
                        date2 = Convert.ToDateTime(varListItem2.SubItems(ColumnToSort).Text)
                    End If
                    If date1 = date2 Then
                        compareResult = 0
                    Else
                        If date1 > date2 Then
                            compareResult = 1
                        Else
                            compareResult = -1
                        End If
                    End If
                Catch ex As Exception
                    ' Fehler abfangen
                End Try

        End Select
        ' Determine whether the sort order is descending
        If OrderOfSort = SortOrder.Ascending Then
            ' Return the result of the comparison
            Return (compareResult)
        ElseIf OrderOfSort = SortOrder.Descending Then
            ' Return the negative of the result of the comparison
            Return (-compareResult)
        Else
            ' Return '0' to indicate they are equal
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Gets or sets the number of the column to which to apply the sorting operation (Defaults to '0').
    ''' </summary>
    Public Property SortColumn() As Integer
        Set(ByVal Value As Integer)
            ' The value is not range-checked. It must be a valid subitem index for every row being
            ' sorted.
            ColumnToSort = Value
        End Set
        Get
            Return (ColumnToSort)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the order of sorting to apply (for example, 'Ascending' or 'Descending').
    ''' </summary>
    Public Property Order() As SortOrder
        Set(ByVal Value As SortOrder)
            OrderOfSort = Value
        End Set
        Get
            Return (OrderOfSort)
        End Get
    End Property


    Public Enum enumSortType
        AlphaSort = 0
        NumericSort = 1
        DateSort = 2
    End Enum

    Public Property SortType() As enumSortType
        Set(ByVal Value As enumSortType)
            TypeOfSort = Value
        End Set
        Get
            Return (TypeOfSort)
        End Get
    End Property

    Private TypeOfSort As enumSortType = enumSortType.AlphaSort
End Class
