Imports System.Data.OracleClient
Imports DbUtility

Namespace Global.LOGON
    ''' <summary>
    ''' The product's login check against its user tables: the password must match the user's
    ''' stored one in cnfgtr_user_mstr as cnfgtr_decoder gives it back (the check PaySlipService
    ''' makes), and the user's role is his group in cnfgtr_grp_user. ErrorText holds the database
    ''' error of the last call, or why DoLogin refused the user, or "".
    ''' </summary>
    Public Class ClsLogin
        Private strCVConnString As String

        Public Property ErrorText As String = ""

        Public Sub New(ByVal ConnString As String)
            strCVConnString = ConnString
        End Sub

        Public Function DoLogin(ByVal UserID As String, ByVal Password As String) As Boolean
            Dim oDB As New DataObjectClass(strCVConnString)
            Dim dtUser As DataTable = oDB.getSQLDataTable("SELECT COUNT(*) FROM cnfgtr_user_mstr WHERE userid=:pUserId AND cnfgtr_decoder(upassword)=:pPassword",
                New IDataParameter() {New OracleParameter("pUserId", UserID), New OracleParameter("pPassword", Password)})
            ErrorText = oDB.ErrorMessage
            Dim blnValid As Boolean = Not IsNothing(dtUser) AndAlso CInt(dtUser.Rows(0)(0)) = 1
            If Not blnValid AndAlso ErrorText = "" Then ErrorText = "Invalid User ID or Password"
            Return blnValid
        End Function

        Public Function GetUserRole(ByVal UserID As String) As String
            Dim oDB As New DataObjectClass(strCVConnString)
            Dim dtRole As DataTable = oDB.getSQLDataTable("SELECT grpid FROM cnfgtr_grp_user WHERE userid=:pUserId",
                New IDataParameter() {New OracleParameter("pUserId", UserID)})
            ErrorText = oDB.ErrorMessage
            If IsNothing(dtRole) OrElse dtRole.Rows.Count = 0 OrElse IsDBNull(dtRole.Rows(0)(0)) Then
                Return ""
            End If
            Return CStr(dtRole.Rows(0)(0))
        End Function
    End Class
End Namespace
