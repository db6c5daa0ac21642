Imports DB.DALRIVIKFun.BIZ
Imports System.Data.SqlClient
''' <summary>
''' Builds SQL text for codSubsidyOutlay, which links a subsidy category (SubCatCode) to outlay
''' codes within one codCodeVer. The caller binds the @ parameters and runs the statements.
''' </summary>
Public Class DALSubOul

    ''' <summary>
    ''' Only codCodeVer and SubCatCode are matched, so one call removes every outlay linked to that
    ''' category in that version, not a single link.
    ''' </summary>
    Public Shared Function GetDeleteSql()
        Dim strSql As String
        strSql = " Delete From  codSubsidyOutlay
                                Where 1=1 
    And codCodeVer = @parcodCodeVer And SubCatCode = @parSubCatCode 
"

        Return strSql
    End Function
    ''' <summary>
    ''' The row is found by all three old columns, which together identify one link, and any of the
    ''' three may be changed.
    ''' </summary>
    Public Shared Function GetEditSql() As String

        GetEditSql = " Update codSubsidyOutlay Set 
   codCodeVer = @parcodCodeVer, SubCatCode = @parSubCatCode 
, OutlayCode = @parOutlayCode 
                             Where 1=1 
 And codCodeVer = @parOldcodCodeVer And SubCatCode = @parOldSubCatCode 
 And OutlayCode = @parOldOutlayCode "

    End Function
    Public Shared Function GetInsertSql() As String
        GetInsertSql = " Insert Into codSubsidyOutlay ( 
   codCodeVer , SubCatCode , OutlayCode                       
                                    ) Values (
   @parcodCodeVer , @parSubCatCode , @parOutlayCode                       
                            )"

    End Function
    ''' <summary>
    ''' Reads the link table alone, with no join. Each filter is added only when supplied, meaning a
    ''' positive version or non-empty text. parWhereTxt must start with And, and parOrderTxt holds
    ''' only the column list.
    ''' </summary>
    Public Shared Function GetSelectSqlV1(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If

        strSql += "  From  codSubsidyOutlay
                                Where 1=1 
"
        If parcodCodeVer > 0 Then
            strSql += " And codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            strSql += " And SubCatCode =  @parSubCatCode"
        End If
        If parOutlayCode <> Nothing Then
            strSql += " And OutlayCode =  @parOutlayCode"
        End If
        If parWhereTxt <> Nothing Then
            strSql += parWhereTxt
        End If

        strSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            strSql += "  1  "
        End If

        Return strSql

    End Function
    ''' <summary>
    ''' Inner-joins each link to codOutlayCode on version and outlay code, so a link whose code has
    ''' no codOutlayCode row in that version is dropped from the result.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            ' The display name is the padding character repeated oulLevel − 1 times, then the
            ' code, a space and the name. A level-3 code gets two padding characters and a level-1
            ' code none.
            strSql += " Select S.codCodeVer, O.oulOutlayCode,  REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) +  O.oulOutlayCode + ' ' +  O.oulOutlayName As oulOutlayName, O.oulLevel 
"
        End If

        strSql += "  From  codSubsidyOutlay S Join codOutlayCode O ON S.codCodeVer = O.codCodeVer And S.OutlayCode = O.oulOutlayCode 
                                Where 1=1 
"
        If parcodCodeVer > 0 Then
            strSql += " And S.codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            strSql += " And SubCatCode =  @parSubCatCode"
        End If
        If parOutlayCode <> Nothing Then
            strSql += " And OutlayCode =  @parOutlayCode"
        End If
        If parWhereTxt <> Nothing Then
            strSql += parWhereTxt
        End If

        strSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            strSql += "  1  "
        End If

        Return strSql

    End Function
    Public Shared Function LoadSelecteOutlaySql(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        strSql += " Select S.codCodeVer, O.oulOutlayCode,  REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) +  O.oulOutlayCode + ' ' +  O.oulOutlayName As oulOutlayName, O.oulLevel 
       From codSubsidyOutlay S 
                Join codOutlayCode O ON S.codCodeVer=@parCodCodeVer And S.codCodeVer = O.codCodeVer 
                           And S.OutlayCode = O.oulOutlayCode  
       Where S.codCodeVer=@parCodCodeVer And S.SubCatCode=@parSubCatCode 
"

        If parWhereTxt <> Nothing Then
            strSql += parWhereTxt
        End If

        strSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            strSql += "    O.oulOutlayCode   "
        End If

        Return strSql

    End Function
    ''' <summary>
    ''' Returns the version's codOutlayCode rows that have no link to the category, the counterpart
    ''' of LoadSelecteOutlaySql. It needs the same two bound parameters and the same default
    ''' outlay-code order.
    ''' </summary>
    Public Shared Function LoadUnSelectOutlaySql(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        strSql += " Select O.codCodeVer, O.oulOutlayCode,  REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) +  O.oulOutlayCode + ' ' + O.oulOutlayName As oulOutlayName , O.oulLevel 
       From codOutlayCode O Where O.codCodeVer=@parCodCodeVer 
                           And O.oulOutlayCode Not In (Select S.OutlayCode From codSubsidyOutlay S    
       Where S.codCodeVer=@parCodCodeVer And S.SubCatCode=@parSubCatCode ) 
"

        If parWhereTxt <> Nothing Then
            strSql += parWhereTxt
        End If

        strSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            strSql += "    O.oulOutlayCode  "
        End If

        Return strSql

    End Function

End Class
