Namespace SystemData.DAT

    Public NotInheritable Class SysDataDT

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The menu entry MenuID (sysMenu.PK_MnuNo) as a list keyed by column name (any case):
        ''' "PK_MnuNo" and "mnuMode", the '&amp;'-separated key=value settings the page reads,
        ''' e.g. "rptflag=Report32&amp;mod=2". An unknown or non-numeric MenuID gives an empty
        ''' list, so list("PK_MnuNo") &amp; "" is "" and the page refuses entry. cn, when given, is
        ''' used and left as it was.
        ''' </summary>
        Public Shared Function GetMenuModeDT(ByVal MenuID As String, Optional ByVal cn As SqlConnection = Nothing) As SortedList
            Dim menu As New SortedList(CaseInsensitiveComparer.DefaultInvariant)
            Dim menuNo As Integer
            If Not Integer.TryParse(Trim(MenuID & ""), menuNo) Then Return menu
            Dim ps As New List(Of SqlParameter)
            ps.Add(Par("@MnuNo", SqlDbType.Int, menuNo))
            Dim dt As DataTable = RunTable("SELECT PK_MnuNo, mnuMode FROM sysMenu WHERE PK_MnuNo = @MnuNo", ps, cn)
            If dt.Rows.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    menu(col.ColumnName) = dt.Rows(0)(col)
                Next
            End If
            Return menu
        End Function

    End Class

End Namespace
