Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Column sets for data grids that generate their columns. A grid given a list through
''' AutoGenerateColumnForMemberNames generates columns only for the members named in the list
''' (UCTabGoodsRelease.xaml). The generated columns are read-only: the grid's edits would change
''' only the cached objects (a pallet is released through btnRelease).
''' </summary>
Public Class DatagridConfigurations

    ''' <summary>
    ''' Members of StockLocation shown in the goods release list.
    ''' </summary>
    Public Shared ReadOnly StockLocationConfigStockRelease As New List(Of String) From {"description", "stock", "quantity", "incomingDate", "palletLocked"}

    Public Shared ReadOnly AutoGenerateColumnForMemberNamesProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("AutoGenerateColumnForMemberNames", GetType(List(Of String)), GetType(DatagridConfigurations), New PropertyMetadata(Nothing, AddressOf onAutoGenerateColumnForMemberNamesChanged))

    Public Shared Function GetAutoGenerateColumnForMemberNames(element As DependencyObject) As List(Of String)
        Return element.GetValue(AutoGenerateColumnForMemberNamesProperty)
    End Function

    Public Shared Sub SetAutoGenerateColumnForMemberNames(element As DependencyObject, value As List(Of String))
        element.SetValue(AutoGenerateColumnForMemberNamesProperty, value)
    End Sub

    Private Shared Sub onAutoGenerateColumnForMemberNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim grid As DataGrid = TryCast(d, DataGrid)
        If IsNothing(grid) Then Return

        RemoveHandler grid.AutoGeneratingColumn, AddressOf onAutoGeneratingColumn
        If Not IsNothing(e.NewValue) Then
            grid.AutoGenerateColumns = True
            AddHandler grid.AutoGeneratingColumn, AddressOf onAutoGeneratingColumn
        End If
    End Sub

    Private Shared Sub onAutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
        Dim memberNames As List(Of String) = GetAutoGenerateColumnForMemberNames(sender)
        If Not IsNothing(memberNames) AndAlso Not memberNames.Contains(e.PropertyName) Then
            e.Cancel = True
        End If
        e.Column.IsReadOnly = True
    End Sub

End Class
