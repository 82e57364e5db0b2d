' Checks a configuration table for a row that matches a product, button, mode, sub-mode,
' endorsement and page type.
Imports DbUtility
Imports System
Imports System.Data.OracleClient

Public Class FixedPageDisableButtons

    Private objCVDataObjCls As DataObjectClass
    Private objCVDataTable As DataTable
    Private objCVDataRow As DataRow
    Private strCVQry As String = ""

    ''' <summary>
    ''' Returns False when at least one matching row exists, and True when none exists or anything
    ''' fails. An empty or Nothing SubMode matches rows marked 'NONE' or null, and an empty
    ''' EndorsementType matches only null codes.
    ''' </summary>
    Public Function IsButtonDisable(ByVal strLVProductCode As String, ByVal ButtonName As String, ByVal MOP As String, ByVal SubMode As String, ByVal EndorsementType As String, ByVal PageType As String) As Boolean
        Try
            objCVDataObjCls = New DataObjectClass

            strCVQry = "select BUTTON_NAME,MODE_OF_OPERATION,SUB_MODE,ENDORSEMENT_CODE from CONFSYS.CNFGTR_FIXED_PAGE_BTN_DISABLE where PRODUCT_CODE = '" & Replace(strLVProductCode, "'", "''") & "' and BUTTON_NAME = '" & Replace(ButtonName, "'", "''") & "' and MODE_OF_OPERATION = '" & Replace(MOP, "'", "''") & "'"
            If SubMode = "" OrElse SubMode = Nothing Then
                strCVQry = strCVQry & " and (SUB_MODE = 'NONE' OR SUB_MODE is null)"
            Else
                strCVQry = strCVQry & " and SUB_MODE = '" & Replace(SubMode, "'", "''") & "'"
            End If
            If EndorsementType = "" Then
                strCVQry = strCVQry & " and ENDORSEMENT_CODE is null"
            Else
                strCVQry = strCVQry & " and ENDORSEMENT_CODE = '" & Replace(EndorsementType, "'", "''") & "'"
            End If

            strCVQry = strCVQry & " and PAGE_TYPE = '" & Replace(PageType, "'", "''") & "'"

            ' Wraps the filter in a count so that exactly one row comes back.
            strCVQry = "select count(*) count from (" & strCVQry & ")"
            objCVDataRow = objCVDataObjCls.getSQLDataRow(strCVQry)

            If objCVDataRow.Item("count") > 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return True
        Finally
            objCVDataObjCls.Dispose()
            objCVDataObjCls = Nothing
        End Try
    End Function


End Class
