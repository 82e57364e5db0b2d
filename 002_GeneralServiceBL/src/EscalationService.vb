' Works out ranges of request IDs for escalation and sends approval-escalation mail for a set of
' requests. GetAssignAbsoluteMinMaxRequestID finds the lowest and highest ID among pending ('I')
' requests whose module index starts with M and that join to a proposal record. It stores that
' range as both the absolute bounds and the working window. GetAssignMinMaxRequestID then narrows
' the working window to one batch, using the absolute maximum set by the first call.
' ApprovalEscalate loads the given requests, builds a mail table and hands it to MessageUtility.
' The two range methods append failures to ErrorText.
Imports DbUtility
Imports System
Imports System.Configuration


Public Class EscalationService
    Private dclass As New Datedll.DateClass
    ''' <summary>
    ''' The absolute bounds cover all matching pending requests, and Min/Max are the current batch
    ''' window inside them.
    ''' </summary>
    Private intMinRequestID, intMaxRequestID, intAbsoluteMaxRequestID, intAbsoluteMinRequestID As Integer
    ''' <summary>
    ''' Collects the text of each exception caught by the range methods and is never cleared within
    ''' this class.
    ''' </summary>
    Private strErrorText As String = ""

    Public Property MinRequestID() As Integer
        Get
            Return intMinRequestID
        End Get
        Set(ByVal value As Integer)
            intMinRequestID = value
        End Set
    End Property

    Public Property MaxRequestID() As Integer
        Get
            Return intMaxRequestID
        End Get
        Set(ByVal value As Integer)
            intMaxRequestID = value
        End Set
    End Property

    Public Property AbsoluteMaxRequestID() As Integer
        Get
            Return intAbsoluteMaxRequestID
        End Get
        Set(ByVal value As Integer)
            intAbsoluteMaxRequestID = value
        End Set
    End Property

    Public Property AbsoluteMinRequestID() As Integer
        Get
            Return intAbsoluteMinRequestID
        End Get
        Set(ByVal value As Integer)
            intAbsoluteMinRequestID = value
        End Set
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return strErrorText
        End Get
    End Property


    ''' <summary>
    ''' Reads the whole range as one aggregate row and copies it into both the absolute and the
    ''' working bounds, so the first batch starts at the lowest pending ID. The inner ORDER BY has
    ''' no effect on MIN/MAX. If nothing matches, both columns come back as DBNull, the Integer
    ''' assignment throws, and the Catch path returns False.
    ''' </summary>
    Public Function GetAssignAbsoluteMinMaxRequestID() As Boolean
        Dim objDataObjectClass As New DataObjectClass, objDataTable As New DataTable, strQuery As String
        Try
            strQuery = "SELECT MIN(REQUESTID) MIN_REQUESTID, MAX(REQUESTID) MAX_REQUESTID FROM (SELECT REQUESTID FROM cnfgtr_request t,gen_prop_information_tab t1 WHERE t.trans_no = t1.num_reference_number AND t1.dat_reference_date=t.trans_date AND t.REQUEST_STATUS = 'I' AND t.moduleindx LIKE 'M%' ORDER BY REQUESTID ASC, GENERATE_DATE DESC) "
            objDataTable = objDataObjectClass.getSQLDataTable(strQuery)
            If IsNothing(objDataTable) Then
                Return False
            End If
            intAbsoluteMinRequestID = objDataTable.Rows(0)("MIN_REQUESTID")
            intAbsoluteMaxRequestID = objDataTable.Rows(0)("MAX_REQUESTID")
            intMinRequestID = objDataTable.Rows(0)("MIN_REQUESTID")
            intMaxRequestID = objDataTable.Rows(0)("MAX_REQUESTID")
            Return True
        Catch ex As Exception
            ' After logging, control falls off the end of the function, so it returns the default
            ' False.
            strErrorText = strErrorText & ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Narrows the working window to at most intClusterSize rows, starting at MinRequestID and
    ''' capped at AbsoluteMaxRequestID. Example: with MinRequestID 100, absolute maximum 500 and
    ''' size 50, IDs from 100 upward are ordered, the first 50 rows are kept, and Min/Max become the
    ''' lowest and highest of those. Calling again without moving MinRequestID past MaxRequestID
    ''' returns the same window.
    ''' </summary>
    Public Function GetAssignMinMaxRequestID(intClusterSize As Integer) As Boolean
        Dim objDataObjectClass As New DataObjectClass, objDataTable As New DataTable, strQuery As String, strClusterSize As String
        Try
            ' Zero means no row limit, so the rest of the range up to the absolute maximum forms
            ' one batch.
            If intClusterSize = 0 Then
                strClusterSize = ""
            Else
                ' rownum is applied in the outer select, so it keeps the first N rows after the
                ' inner ordering.
                strClusterSize = " WHERE rownum <=" & intClusterSize
            End If
            strQuery = "SELECT MIN(REQUESTID) MIN_REQUESTID, MAX(REQUESTID) MAX_REQUESTID FROM (SELECT REQUESTID FROM (SELECT REQUESTID FROM cnfgtr_request t,gen_prop_information_tab t1 WHERE t.trans_no=t1.num_reference_number AND t1.dat_reference_date=t.trans_date AND REQUEST_STATUS = 'I' AND t.moduleindx LIKE 'M%' AND REQUESTID>=" & intMinRequestID & " AND REQUESTID <=" & intAbsoluteMaxRequestID & " ORDER BY REQUESTID ASC, GENERATE_DATE DESC) " & strClusterSize & ") "
            objDataTable = objDataObjectClass.getSQLDataTable(strQuery)
            If IsNothing(objDataTable) Then
                Return False
            End If
            intMinRequestID = objDataTable.Rows(0)("MIN_REQUESTID")
            intMaxRequestID = objDataTable.Rows(0)("MAX_REQUESTID")
            Return True
        Catch ex As Exception
            strErrorText = strErrorText & ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Takes a map from request ID (key) to group or engineer ID (value), loads those requests and
    ''' builds one mail row for each loaded request. Returns True even when no rows are found or
    ''' mailed, and False only when an exception escapes.
    ''' </summary>
    Public Function ApprovalEscalate(ByVal objEscalableDictionary As Dictionary(Of String, String)) As Boolean
        Try
            Dim objDOC As New DataObjectClass, objNewTable As New DataTable, objRow As DataRow
            Dim objCDataTable As DataTable = New DataTable
            Dim gentString As String, gentDateString As String, parentString As String, parentLongString As String,
            remarksString As String, strEscalationMailSender As String
            Dim strPropNo As String, strProdCode As String, strSQL As String
            Dim intEscalateReqNo As Decimal
            Dim aListParent As New ArrayList
            Dim aListParentGrp As New ArrayList
            Dim aListChildGrp As New ArrayList

            strEscalationMailSender = ConfigurationManager.AppSettings("EscalationMailSender")

            For intRowCnt As Integer = 0 To (objEscalableDictionary.Count - 1) Step 1
                ' Distinct values become the recipient list, and distinct keys, with quotes
                ' doubled, become the IN list.
                If Not aListParentGrp.Contains(objEscalableDictionary.Values(intRowCnt)) Then
                    aListParentGrp.Add(objEscalableDictionary.Values(intRowCnt).ToString) 'ARRAY OF ENGINEER ID
                End If
                If Not aListChildGrp.Contains(objEscalableDictionary.Keys(intRowCnt)) Then
                    aListChildGrp.Add(Replace(objEscalableDictionary.Keys(intRowCnt).ToString, "'", "''")) 'ARRAY OF REQUEST ID
                End If
            Next

            ' Both names point to the same list object.
            aListParent = aListParentGrp

            ' Example: keys 101 and 102 give '101' , '102' once the outer quotes are added.
            parentLongString = String.Join("' , '", CType(aListChildGrp.ToArray(GetType(String)), String()))
            parentLongString = "'" & parentLongString & "'"

            objNewTable.Columns.Add("GROUPNAME")
            objNewTable.Columns.Add("REQUESTID")
            objNewTable.Columns.Add("TRANSNO")
            objNewTable.Columns.Add("TRANSDATE")
            objNewTable.Columns.Add("REMARKS")
            objNewTable.Columns.Add("CHILDGROUP")
            objNewTable.Columns.Add("ESCALATEDATE")

            strSQL = "select a.GRPID as GRPID,a.REQUESTID as TRANS_NO,to_char(a.TRANS_DATE,'DD/MM/YYYY') as TRANS_DATE,to_char(sysdate,'DD/MM/YYYY') as ESCDATE,a.REMARKS as REMARKS," &
                                "a.TRANS_NO as PROPOSALNO,a.OFFICE_CODE,a.FROMUSER,a.GENERATE_DATE,a.ASSIGNID,a.REQUEST_STATUS," &
                                "a.PRODUCT_NAME,a.CUSTOMER_NAME,a.CUSTOMER_ID,a.MODULEINDX,a.TXT_INTERMEDIARY_CD,a.TXT_INTERMEDIARY_NAME," &
                                "a.TXT_DEAL_ID,a.NUM_INSERT_TRANS_ID,a.DAT_INSERT_DATE from CNFGTR_REQUEST a " &
                                "WHERE REQUESTID IN (" & parentLongString & ")"
            objCDataTable = objDOC.getSQLDataTable(strSQL)

            If objCDataTable.Rows.Count > 0 Then
                For i As Integer = 0 To (objCDataTable.Rows.Count - 1) Step 1
                    ' Errors in a single row are swallowed, so one bad row does not stop the
                    ' others.
                    Try
                        'first datatable
                        parentString = objCDataTable.Rows(i)("GRPID").ToString()
                        ' TRANS_NO is the alias of REQUESTID here. The lookup below uses this
                        ' number's text form, so a key written differently, such as 0101 for 101,
                        ' throws KeyNotFoundException, and the inner Catch drops that row.
                        intEscalateReqNo = objCDataTable.Rows(i)("TRANS_NO").ToString()
                        gentDateString = objCDataTable.Rows(i)("ESCDATE").ToString()
                        gentString = objCDataTable.Rows(i)("TRANS_DATE").ToString()
                        remarksString = objCDataTable.Rows(i)("REMARKS").ToString
                        strPropNo = objCDataTable.Rows(i)("PROPOSALNO").ToString()
                        strProdCode = objCDataTable.Rows(i)("OFFICE_CODE").ToString()


                        'second datatable
                        objRow = objNewTable.NewRow
                        ' GROUPNAME takes the dictionary value for this request, while CHILDGROUP
                        ' takes the GRPID column.
                        objRow("GROUPNAME") = objEscalableDictionary(intEscalateReqNo.ToString)
                        objRow("REQUESTID") = intEscalateReqNo.ToString
                        objRow("TRANSNO") = strPropNo
                        objRow("TRANSDATE") = gentString
                        objRow("REMARKS") = remarksString
                        objRow("CHILDGROUP") = parentString
                        objRow("ESCALATEDATE") = gentDateString
                        objNewTable.Rows.Add(objRow)
                    Catch ex As Exception

                    End Try

                Next
            End If

            ' Mail goes out only when at least one row was built.
            If objNewTable.Rows.Count > 0 Then
                Dim objGSP As New GeneralServiceParam
                objGSP.SystemMailSender = ConfigurationManager.AppSettings("systemMailSender")
                objGSP.SystemMailServer = ConfigurationManager.AppSettings("systemMailServer")
                objGSP.EscalationMailSender = ConfigurationManager.AppSettings("EscalationMailSender")
                objGSP.EmailAuthPassword = ConfigurationManager.AppSettings("systemMailPassword")
                objGSP.EmailPort = ConfigurationManager.AppSettings("systemMailPort")
                Dim objMessageUtility As New MessageUtility(objGSP)
                ' The mail routine also receives the raw query result and the original dictionary.
                objMessageUtility.SendEmailForApprovalEscalation(objNewTable, aListParent, strEscalationMailSender, objCDataTable, objEscalableDictionary)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
