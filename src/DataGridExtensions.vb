' Applies one programmatic sort to a WPF DataGrid, keeping the view's sort descriptions and the
' column header arrows in agreement.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls

Public Module DataGridExtensions

#Region "Public Methods"

    <Extension()>
    Public Sub Sort(dataGrid As DataGrid, Optional columnIndex As Integer = 0, Optional sortDirection As ListSortDirection = ListSortDirection.Ascending)
        Dim column As DataGridColumn = dataGrid.Columns(columnIndex)
        dataGrid.Items.SortDescriptions.Clear()
        dataGrid.Items.SortDescriptions.Add(New SortDescription(column.SortMemberPath, sortDirection))
        For Each col As DataGridColumn In dataGrid.Columns
            ' Clearing every column's arrow first leaves only the sorted column showing one.
            col.SortDirection = Nothing
        Next
        column.SortDirection = sortDirection
        dataGrid.Items.Refresh()
    End Sub

#End Region

End Module
