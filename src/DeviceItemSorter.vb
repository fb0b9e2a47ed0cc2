''' <summary>
''' Sorts DeviceItem objects by TypeName, then by DisplayName.
''' </summary>
Friend Class DeviceItemSorter
    Inherits Generic.Comparer(Of BravaNix.DataItems.DeviceItem)

    ''' <summary>
    ''' Custom comparison function for DeviceItem objects.
    ''' </summary>
    ''' <param name="x">First DeviceItem object to compare.</param>
    ''' <param name="y">Second DeviceItem object to compare.</param>
    ''' <returns>Integer value indicating the comparison order.</returns>
    Public Overrides Function Compare(x As BravaNix.DataItems.DeviceItem, y As BravaNix.DataItems.DeviceItem) As Integer

        Dim IntResult As Integer = 0

        Try

            IntResult = 0

            ' Nothing items sort after every non-null item and two Nothing items are equal, so
            ' nulls gather at the end. Text comparison ignores case.
            If x Is Nothing And y Is Nothing Then
                'Compare two null items.
                IntResult = 0

            ElseIf x Is Nothing Then
                'First object came up nothing, have it compare last.
                IntResult = 1

            ElseIf y Is Nothing Then
                'Second object came up nothing, have it compare last.
                IntResult = -1

            Else
                'Compare by TypeName first.
                IntResult = StrComp(x.TypeName, y.TypeName, CompareMethod.Text)

                'If types match, compare by displayname.
                If IntResult = 0 Then IntResult = StrComp(x.DisplayName, y.DisplayName, CompareMethod.Text)

            End If

        Catch ex As Exception
        End Try

        ' Any exception leaves the result at 0, so the pair is treated as equal.
        Return IntResult

    End Function

End Class
