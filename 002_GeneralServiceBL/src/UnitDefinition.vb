Imports System.Data.OracleClient
Imports DbUtility

Namespace Global.UnitDefinition
    ''' <summary>
    ''' The product's unit definitions in force on a date (dd/MM/yyyy), read from
    ''' CNFGTR_UDTYPE_MSTR: each code names how many decimal places its amounts keep.
    ''' </summary>
    Public Class UdTypes
        Private strCVDate As String
        Private objCVUnits As New Hashtable

        Public Sub New(ByVal strDate As String)
            strCVDate = strDate
        End Sub

        ''' <summary>Loads the definitions; a database error is thrown to the caller.</summary>
        Public Sub GetAllUnits()
            Dim oDB As New DataObjectClass()
            Dim dtUnits As DataTable = oDB.getSQLDataTable("SELECT TXT_UDTYPE_CODE, NUM_DECIMAL_PLACES FROM CNFGTR_UDTYPE_MSTR" &
                " WHERE DAT_START_DATE <= TO_DATE(:pDate,'DD/MM/YYYY') AND (DAT_END_DATE IS NULL OR DAT_END_DATE >= TO_DATE(:pDate,'DD/MM/YYYY'))",
                New IDataParameter() {New OracleParameter("pDate", strCVDate)})
            If IsNothing(dtUnits) Then
                Throw New InvalidOperationException(oDB.ErrorMessage)
            End If
            objCVUnits.Clear()
            For Each drUnit As DataRow In dtUnits.Rows
                objCVUnits(CStr(drUnit(0))) = New clsUdtype(CInt(drUnit(1)))
            Next
        End Sub

        ''' <summary>The definition of the code, or Nothing when none is in force.</summary>
        Public Function UDType(ByVal strCode As String) As clsUdtype
            Return CType(objCVUnits(strCode), clsUdtype)
        End Function
    End Class

    Public Class clsUdtype
        Private intCVDecimalPlaces As Integer

        Friend Sub New(ByVal intDecimalPlaces As Integer)
            intCVDecimalPlaces = intDecimalPlaces
        End Sub

        ''' <summary>The amount rounded to the unit's decimal places, halves away from zero (as Oracle's ROUND).</summary>
        Public Function FormattedData(ByVal dblValue As Double) As Double
            Return Math.Round(dblValue, intCVDecimalPlaces, MidpointRounding.AwayFromZero)
        End Function
    End Class
End Namespace
