Imports DB.Base.BIZ
Imports DB.DALRIVIKFun.BIZ
Imports DB.LSBAct.BIZ
Imports DB.PayFun.BIZ
Imports DB.SystemData.BIZ
Imports ToolsFun
Imports System.Data.SqlClient

''' <summary>
''' Shared functions that only build SQL text for Report7; none opens a connection, so the caller
''' must bind a parameter for every @ placeholder in the returned text and run the command.
''' </summary>
Public Class DALReport7
    ''' <summary>
    ''' Builds a DELETE that narrows with each optional argument. acmYear and the header number are
    ''' always required, so the smallest call removes every Report7 row of that header in that year.
    ''' </summary>
    Public Shared Function GetDeleteSql(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcvNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = -1, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcvSubNo As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = -1, Optional ByVal parAcvSubNo1 As Integer = -1)
        Dim strSql As String
        ' IsNull(acmNoPrv, acmNo) lets a row with a null acmNoPrv match on its own acmNo, so one
        ' header number reaches rows stored either way. Where 1=1 lets each later filter start
        ' with And.
        strSql = " Delete From  Report7
                                Where 1=1 
    And acmYear = @paracmYear  
   And IsNull(acmNoPrv, acmNo) =@parAcmNoPrv 
"
        ' parAcmNo defaults to 0 and counts only when positive, while every filter below defaults
        ' to -1 and counts from 0 upward. So GetDeleteSql(y, 5, parAcmNo1:=0) still adds And
        ' acmNo1 = @paracmNo1 and deletes only that header's rows whose acmNo1 is 0.
        If parAcmNo > 0 Then
            strSql += " And acmNo = @paracmNo 
"
        End If
        If parAcvNo > -1 Then
            strSql += " And acvNo = @paracvNo  
"
        End If
        If parAcmNo1 > -1 Then
            strSql += " And acmNo1 = @paracmNo1 
"
        End If
        If parAcvNo1 > -1 Then
            strSql += "  And acvNo1 = @paracvNo1 
"
        End If
        If parAcmNo2 > -1 Then
            strSql += " And acmNo2 = @paracmNo2 
"
        End If
        If parAcvNo2 > -1 Then
            strSql += " And acvNo2 = @paracvNo2 
"
        End If
        If parAcpPayYear > -1 Then
            strSql += " And acpPayYear = @paracpPayYear 
"
        End If
        If parAcpPayNo > -1 Then
            strSql += " And acpPayNo = @paracpPayNo 
"
        End If
        If parAcvSubNo > -1 Then
            strSql += " And acvSubNo = @parAcvSubNo 
"
        End If
        If parAcpPayNo1 > -1 Then
            strSql += " And acpPayNo1 = @paracpPayNo1 
"
        End If
        If parAcvSubNo1 > -1 Then
            strSql += " And acvSubNo1 = @parAcvSubNo1 
"
        End If

        Return strSql
    End Function
    Public Shared Function GetEditSql() As String
        GetEditSql = " Update Report7 Set 
   acmYear = @paracmYear, acmNo = @paracmNo 
, acvNo = @paracvNo, acmNo1 = @paracmNo1 
, acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 
, acvNo2 = @paracvNo2, acpPayYear = @paracpPayYear 
, acpPayNo = @paracpPayNo, acvSubNo = @parAcvSubNo 
, acpPayNo1 = @paracpPayNo1, acvSubNo1 = @parAcvSubNo1 
, OulName = @parOulName, acmMemo = @paracmMemo 
, PlanName = @parPlanName, subsidy_y = @parsubsidy_y 
, subsidy_n = @parsubsidy_n, PayMoney = @parPayMoney 
, KeepMoney = @parKeepMoney, TotalMoney = @parTotalMoney 
, finish_y = @parfinish_y, finish_n = @parfinish_n 
, bgt_y = @parbgt_y, bgt_n = @parbgt_n 
, unfinishmemo = @parunfinishmemo, ReturnMoney = @parReturnMoney 
, markdate = @parmarkdate, check_y = @parcheck_y, check_n = @parcheck_n 
                             Where 1=1 
 And acmYear = @parOldacmYear And acmNo = @parOldacmNo
 And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1
 And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2
 And acvNo2 = @parOldacvNo2 And acpPayYear = @parOldacpPayYear
 And acpPayNo = @parOldacpPayNo And acvSubNo = @parOldacvSubNo
 And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1
"

    End Function
    ''' <summary>
    ''' Inserts one Report7 row and is the only statement here that writes Memo1, acmNoPrv and
    ''' subsidykind. A row whose acmNoPrv is inserted as null is later matched by GetDeleteSql
    ''' through its own acmNo.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        GetInsertSql = " Insert Into Report7 ( 
acmYear , acmNo , acvNo
 , acmNo1 , acvNo1 , acmNo2
 , acvNo2 , acpPayYear , acpPayNo
 , acvSubNo , acpPayNo1 , acvSubNo1
 , OulName , acmMemo , PlanName
 , subsidy_y , subsidy_n , PayMoney
 , KeepMoney , TotalMoney , finish_y
 , finish_n , bgt_y , bgt_n
 , unfinishmemo , ReturnMoney , markdate
 , check_y , check_n , Memo1, acmNoPrv, subsidykind                      
                                  ) Values (
@paracmYear , @paracmNo , @paracvNo
 , @paracmNo1 , @paracvNo1 , @paracmNo2
 , @paracvNo2 , @paracpPayYear , @paracpPayNo
 , @parAcvSubNo , @paracpPayNo1 , @parAcvSubNo1
 , @parOulName , @paracmMemo , @parPlanName
 , @parsubsidy_y , @parsubsidy_n , @parPayMoney
 , @parKeepMoney , @parTotalMoney , @parfinish_y
 , @parfinish_n , @parbgt_y , @parbgt_n
 , @parunfinishmemo , @parReturnMoney , @parmarkdate
 , @parcheck_y , @parcheck_n , @parMemo1, @paracmNoPrv, @parSubsidyKind  
                            )"

    End Function
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracmNo As Integer = 0, Optional ByVal paracvNo As Integer = 0, Optional ByVal paracmNo1 As Integer = 0, Optional ByVal paracvNo1 As Integer = 0, Optional ByVal paracmNo2 As Integer = 0, Optional ByVal paracvNo2 As Integer = 0, Optional ByVal paracpPayYear As Integer = 0, Optional ByVal paracpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal paracpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        ' VB compares a string with Nothing as if Nothing were empty text, so both fall back to
        ' Select *. A supplied parSelectTxt must itself begin with Select.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If

        strSql += "  From  Report7
                                Where 1=1 
"
        If paracmYear > 0 Then
            strSql += " And acmYear =  @paracmYear"
        End If
        If paracmNo > 0 Then
            strSql += " And acmNo =  @paracmNo"
        End If
        If paracvNo > 0 Then
            strSql += " And acvNo =  @paracvNo"
        End If
        If paracmNo1 > 0 Then
            strSql += " And acmNo1 =  @paracmNo1"
        End If
        If paracvNo1 > 0 Then
            strSql += " And acvNo1 =  @paracvNo1"
        End If
        If paracmNo2 > 0 Then
            strSql += " And acmNo2 =  @paracmNo2"
        End If
        If paracvNo2 > 0 Then
            strSql += " And acvNo2 =  @paracvNo2"
        End If
        If paracpPayYear > 0 Then
            strSql += " And acpPayYear =  @paracpPayYear"
        End If
        If paracpPayNo > 0 Then
            strSql += " And acpPayNo =  @paracpPayNo"
        End If
        If parAcvSubNo > 0 Then
            strSql += " And acvSubNo =  @parAcvSubNo"
        End If
        If paracpPayNo1 > 0 Then
            strSql += " And acpPayNo1 =  @paracpPayNo1"
        End If
        If parAcvSubNo1 > 0 Then
            strSql += " And acvSubNo1 =  @parAcvSubNo1"
        End If
        ' parWhereTxt is appended right after the generated filters, so it must start with its own
        ' And.
        If parWhereTxt <> Nothing Then
            strSql += parWhereTxt
        End If

        ' Without parOrderTxt the rows are ordered by the first selected column. A supplied
        ' parOrderTxt is only the column list, since Order By is already written.
        strSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql += parOrderTxt
        Else
            strSql += "  1  "
        End If

        Return strSql

    End Function
    ''' <summary>
    ''' Changes only the twelve key columns of the row found by its old key and leaves every data
    ''' column as stored, which moves a row to a new key without resending its contents.
    ''' </summary>
    Public Shared Function GetEditKeySql() As String

        GetEditKeySql = " Update Report7 Set 
               acmYear = @paracmYear, acmNo = @paracmNo 
               , acvNo = @paracvNo, acmNo1 = @paracmNo1 
               , acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 
               , acvNo2 = @paracvNo2, acpPayYear = @paracpPayYear 
               , acpPayNo = @paracpPayNo, acvSubNo = @parAcvSubNo 
               , acpPayNo1 = @paracpPayNo1, acvSubNo1 = @parAcvSubNo1 
     Where 1=1 
                   And acmYear = @parOldacmYear And acmNo = @parOldacmNo
                   And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1
                   And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2
                   And acvNo2 = @parOldacvNo2 And acpPayYear = @parOldacpPayYear
                   And acpPayNo = @parOldacpPayNo And acvSubNo = @parOldacvSubNo
                   And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1
"

    End Function

End Class
