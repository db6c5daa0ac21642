Imports DB.Base.BIZ
Imports MyToolFun
Imports ToolsFun

' The rules of the module's own libraries that the pages rest on.
Public Class LibraryTests
    <Fact>
    Public Sub RocDatesConvertBothWays()
        ' The year gains 1911, so ROC 113/06/30 becomes 2024/06/30, from the slashed or the
        ' seven-digit compact form.
        Assert.Equal("2024/06/30", WebDateFun.StrToDate("113/06/30"))
        Assert.Equal("2024/06/30", WebDateFun.StrToDate("1130630"))
        ' Text that is not a date, or an impossible day such as 02/30, gives Nothing.
        Assert.Null(WebDateFun.StrToDate("abc"))
        Assert.Null(WebDateFun.StrToDate("113/02/30"))
        ' The reverse conversion subtracts 1911 and zero-pads, so 2010/5/1 becomes 099/05/01.
        Assert.Equal("113/06/30", BaseBiz.WDateToCDate("2024/06/30"))
        Assert.Equal("099/05/01", BaseBiz.WDateToCDate("2010/5/1"))
        Assert.Equal("", BaseBiz.WDateToCDate(""))
    End Sub

    <Fact>
    Public Sub CheckConnectionOwnsOnlyWhatItOpens()
        Dim cm As SqlCommand = Nothing, tr As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        ' With all inputs Nothing, it opens a connection and transaction and returns True.
        Assert.True(SQLDBTool.CheckConnection(cm, tr, cn, cm, tr, cn))
        Try
            Assert.Equal(ConnectionState.Open, cn.State)
            Assert.Same(tr, cm.Transaction)
            Dim cm2 As SqlCommand = Nothing, tr2 As SqlTransaction = Nothing, cn2 As SqlConnection = Nothing
            ' Given live objects, it passes the same ones back and returns False, leaving closing
            ' to whoever opened them.
            Assert.False(SQLDBTool.CheckConnection(cm, tr, cn, Nothing, "Select 1", cm2, tr2, cn2))
            Assert.Same(cn, cn2)
            Assert.Same(tr, tr2)
            Assert.Equal(1, CInt(cm2.ExecuteScalar()))
        Finally
            ' The test owns what the first call opened, so it rolls back and closes here.
            tr.Rollback()
            cn.Close()
        End Try
    End Sub
End Class
