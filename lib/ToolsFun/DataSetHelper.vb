''' <summary>DataTable helpers that work on tables already in memory.</summary>
Public Class DataSetHelper

    ''' <summary>
    ''' A new table named tableName with one column fieldName (of the source column's type) holding
    ''' each distinct value of that column once, in the order of first appearance; NULL counts as a
    ''' value of its own. Sort its DefaultView for an ordered list.
    ''' </summary>
    Public Function SelectDistinct(ByVal tableName As String, ByVal sourceTable As DataTable, ByVal fieldName As String) As DataTable
        Dim dt As New DataTable(tableName)
        dt.Columns.Add(fieldName, sourceTable.Columns(fieldName).DataType)
        Dim seen As New HashSet(Of Object)
        For Each row As DataRow In sourceTable.Rows
            Dim value As Object = row(fieldName)
            If seen.Add(value) Then dt.Rows.Add(value)
        Next
        Return dt
    End Function

End Class
