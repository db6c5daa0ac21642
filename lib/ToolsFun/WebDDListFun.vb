''' <summary>Filling and searching the drop-down lists of the pages.</summary>
Public NotInheritable Class WebDDListFun

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fills ddl from source: column 0 is the item value, column 1 the text (column 0 again when
    ''' the table has one column). firstText, when given, becomes a first item with value
    ''' firstValue ("" when Nothing) - the "......" entry that stands for "no choice". With
    ''' firstWhenEmpty False that entry is added only when the table has rows, so an empty list
    ''' stays empty (the outlay lists then add their own placeholder). keepItems True appends to
    ''' the items already in the list instead of replacing them.
    ''' </summary>
    Public Shared Sub SetItems(ByVal ddl As ListControl, ByVal source As DataTable, Optional ByVal firstText As String = Nothing,
                               Optional ByVal firstValue As String = Nothing, Optional ByVal keepItems As Boolean = False,
                               Optional ByVal firstWhenEmpty As Boolean = True)
        If Not keepItems Then ddl.Items.Clear()
        Dim hasRows As Boolean = source IsNot Nothing AndAlso source.Rows.Count > 0
        If firstText IsNot Nothing AndAlso (hasRows OrElse firstWhenEmpty) Then
            ddl.Items.Add(New ListItem(firstText, firstValue & ""))
        End If
        If Not hasRows Then Return
        Dim textCol As Integer = If(source.Columns.Count > 1, 1, 0)
        For Each row As DataRow In source.Rows
            ddl.Items.Add(New ListItem(row(textCol) & "", row(0) & ""))
        Next
    End Sub

    ''' <summary>Adds an item (value, text) at index, or at the end when index is -1; a NULL value or text is "".</summary>
    Public Shared Sub AddItem(ByVal items As ListItemCollection, ByVal value As Object, ByVal text As Object, Optional ByVal index As Integer = -1)
        Dim item As New ListItem(text & "", value & "")
        If index < 0 OrElse index >= items.Count Then
            items.Add(item)
        Else
            items.Insert(index, item)
        End If
    End Sub

    ''' <summary>
    ''' The index of the first item whose value is value, -1 when there is none (assigning -1 to
    ''' SelectedIndex clears the selection). ignoreCase True compares without regard to case.
    ''' </summary>
    Public Shared Function FindIdx(ByVal items As ListItemCollection, ByVal value As String, Optional ByVal ignoreCase As Boolean = False) As Integer
        Dim cmp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        For i As Integer = 0 To items.Count - 1
            If String.Equals(items(i).Value, value & "", cmp) Then Return i
        Next
        Return -1
    End Function

End Class
