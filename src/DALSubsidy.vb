Imports DB.DALRIVIKFun.BIZ
Imports System.Data.SqlClient
''' <summary>
''' Builds SQL text for codSubsidyCatName, the category table keyed by codCodeVer and SubCatCode.
''' </summary>
Public Class DALSubsidy

    ''' <summary>
    ''' Deletes one category row by version and code. This statement leaves its links in
    ''' codSubsidyOutlay untouched.
    ''' </summary>
    Public Shared Function GetDeleteSql()
        Dim strSql As String
        strSql = " Delete From  codSubsidyCatName
                                Where 1=1 
    And codCodeVer = @parcodCodeVer And SubCatCode = @parSubCatCode 
 
"

        Return strSql
    End Function
    ''' <summary>
    ''' Finds the row by its old version and code, so the key can change along with SubCatName and
    ''' SubCatLevel. Linked codSubsidyOutlay rows keep the old code unless updated separately.
    ''' </summary>
    Public Shared Function GetEditSql() As String

        GetEditSql = " Update codSubsidyCatName Set 
   codCodeVer = @parcodCodeVer, SubCatCode = @parSubCatCode 
, SubCatName = @parSubCatName, SubCatLevel = @parSubCatLevel 
                             Where 1=1 
 And codCodeVer = @parOldcodCodeVer And SubCatCode = @parOldSubCatCode 
"

    End Function
    Public Shared Function GetInsertSql() As String
        GetInsertSql = " Insert Into codSubsidyCatName ( 
   codCodeVer , SubCatCode , SubCatName                       
 , SubCatLevel                       
                                    ) Values (
   @parcodCodeVer , @parSubCatCode , @parSubCatName                       
 , @parSubCatLevel                       
                            )"

    End Function
    ''' <summary>
    ''' Filters on version only when it is positive and on SubCatCode only when it is non-empty.
    ''' With no arguments it returns every category, ordered by the first column.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim strSql As String

        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If

        strSql += "  From  codSubsidyCatName  
                                Where 1=1 
"
        If parcodCodeVer > 0 Then
            strSql += " And codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            strSql += " And SubCatCode =  @parSubCatCode"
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

End Class
