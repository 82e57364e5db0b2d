' Builds the data for two printable motor documents, a cover note and a quotation, for one
' proposal reference number. Each method creates its own DataObjectClass and assembles an
' Oracle-style SQL query. The query joins the proposal, vehicle risk and cover-note tables on
' reference number plus reference date. The method then reads the returned row and copies each
' column into the single element of a detail array, using a fixed default wherever the column is
' DBNull. Failures are not thrown: they are written to ErrorMsg of the returned
' GeneralServiceResult, which carries the array either way, and both methods reset the shared
' objLVDOC and Sql fields on entry and clear them in Finally.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpContext
Imports Proposal
Imports DbUtility
Imports Datedll
Imports System.Data.Sql
Imports System.Data

''' <summary>
''' Both methods are Friend, so only code in the same assembly can call them; each returns its data
''' in a one-element array inside a GeneralServiceResult.
''' </summary>
Public Class ClsCoverntQuataReport
    ''' <summary>
    ''' Shared by both methods: each assigns a new instance at entry and sets it to Nothing in its
    ''' Finally block, so no connection object outlives a call.
    ''' </summary>
    Dim objLVDOC As DataObjectClass '''For Database Interaction    
    ''' <summary>
    ''' Holds the query text being built by whichever method is running; it is cleared to Nothing
    ''' after each call.
    ''' </summary>
    Dim Sql As String
    ''' <summary>
    ''' Gets cover-note print details for one proposal. The result always carries a one-element
    ''' ClsCovernoteDTLS array, so callers must check ErrorMsg rather than the array length to tell
    ''' success from failure.
    ''' </summary>
    Friend Function GetCovernoteDetailBL(ByVal strLVProposalNo As String) As GeneralServiceResult
        objLVDOC = New DataObjectClass

        Dim CovernoteDetailRow As DataRow
        Dim objCovernoteDTLS() As clsCovernoteDTLS
        Dim objEndorsementResult As New GeneralServiceResult, intRowCounter As Integer = 0
        ' A single slot is allocated because only one row is read per proposal.
        ReDim objCovernoteDTLS(0)
        Try
            ' The element is created before any validation, so even on error the caller receives
            ' an object rather than Nothing in slot 0.
            objCovernoteDTLS(0) = New clsCovernoteDTLS()

            ' A Nothing proposal number only records a message; execution continues into the
            ' query, and a later message from the no-record or Catch branch replaces this one.
            If IsNothing(strLVProposalNo) = True Then
                objEndorsementResult.ErrorMsg = "Invalid Proposal Number."
            End If

            ''Updated on 8  Thu, July  2010 
            Sql = ""
            ' DISTINCT collapses the duplicate rows that the multi-table join can produce for one
            ' reference, so a single row is expected back.
            Sql = "  SELECT DISTINCT  "
            Sql &= "      b.NUM_PRODUCT_CODE,  "
            Sql &= "      b.TXT_PRODUCT_INDEX,  "
            Sql &= "      b.DAT_REFERENCE_DATE REFERENCE_DATE,  "
            ' Scalar subquery; if no node matches the product index it yields NULL, which later
            ' becomes an empty PRODUCT_NAME.
            Sql &= "     (SELECT f.NODECAP FROM CONFSYS.CNFGTR_NODE_MSTR f WHERE f.nodeindx=b.TXT_PRODUCT_INDEX) product_name,  "
            Sql &= "      d.INFORMATION13 CUBIC_CAPACITY,  "
            Sql &= "      b.TXT_COVERNOTE_GEN_TYPE COVERNOTE_TYPE,  "
            Sql &= "      f.AUTO_COVERNOTE_NO AUTO_COVERNOTE_NO,  "
            ''Updated on 8 Thu, July  2010
            Sql &= "      f.MANUAL_COVERNOTE_NO MANUAL_COVERNOTE_NO, "
            Sql &= "      b.DAT_POLICY_EFF_TODATE DATE_OF_EXPIRY_OF_INSURENCE,  "
            Sql &= "      a.REGISTRATIONZONEDESCRIPTION REGISTRATION_MARKS,  "
            Sql &= "      a.REGISTRATIONNUMBERSECTION4 REGISTRATION_NO,  "
            Sql &= "      b.DAT_POLICY_EFF_FROMDATE DATE_OF_ISSUE,  "
            Sql &= "      b.TXT_POLICY_EFF_FROMHOUR TIME_OF_ISSUE,  "
            ' Oracle date arithmetic adds whole days, so PERIOD_OF_VALIDITY is the policy start
            ' date plus 60 days, e.g. a start of 1 January in a non-leap year gives 2 March.
            Sql &= "      b.DAT_POLICY_EFF_FROMDATE + 60  PERIOD_OF_VALIDITY,  "
            Sql &= "      a.VEHICLEMODEL vehicle_model,  "
            Sql &= "      a.VEHICLEMAKE vehicle_make,  "
            Sql &= "      a.YEAROFMANUFACTURE MANUFACTURE_YEAR,  "

            Sql &= "      a.CARRYINGCAPACITY carrying_capacity,  "
            Sql &= "      a.ENGINENUMBER engine_number,  "
            Sql &= "      a.CHASSISNUMBER chassis_number,  "
            Sql &= "      b.TXT_CUSTOMER_NAME NAME_OF_INSURED,  "
            Sql &= "      b.TXT_LOCATION_DESCRIPTION ADDRESS_OF_INSURED,  "

            Sql &= "      a.GROSSVEHICLEWEIGHT GVW, "

            Sql &= "      a.REGISTRATIONZONE REGISTRATION_ZONE,  "

            Sql &= "      a.PLACEOFREGISTRATION REGISTRATION_PLACE,  "
            ' Looks up the branch office's display name from its code; a missing office gives NULL
            ' and so an empty BRANCH_OFFICE_NAME.
            Sql &= "     (select f.TXT_OFFICE from GENMST_TAB_OFFICE f WHERE f.NUM_OFFICE_CD=b.TXT_BRANCH_OFFICE_CODE) BRANCH_OFFICE_NAME  "


            Sql &= "FROM                  "
            Sql &= "      N000706_RISK_HEADER a,  "
            Sql &= "      GEN_PROP_INFORMATION_TAB b,   "
            Sql &= "      CUSTOMER_DETAILS c,   "
            Sql &= "      RISK_HEADERS d,  "
            Sql &= "      GEN_COVERNOTE_LEAF_DETAILS e , "
            Sql &= "      N000706_LOV_VIEW f "
            Sql &= "WHERE   "
            ' Every table is matched on both reference number and reference date, because the
            ' number alone is not used as the key here. CUSTOMER_DETAILS contributes no columns,
            ' but its join means a proposal without a matching customer row returns nothing.
            Sql &= "      a.REFERENCE_NUM = b.NUM_REFERENCE_NUMBER AND  "
            Sql &= "      a.REFERENCE_DATE = b.DAT_REFERENCE_DATE AND   "
            Sql &= "      b.TXT_CUSTOMER_ID = c.CUSTOMER_ID AND  "
            Sql &= "      a.REFERENCE_NUM = d.REFERENCE_NUM AND   "
            Sql &= "      a.REFERENCE_DATE = d.REFERENCE_DATE AND   "
            Sql &= "      a.REFERENCE_NUM = f.PROPOSAL_NO AND  "
            Sql &= "      a.REFERENCE_DATE = f.PROPOSAL_DATE AND  "
            ' Single quotes in the proposal number are doubled so the value stays one SQL string
            ' literal, e.g. O'Neil becomes 'O''Neil'.
            Sql &= "      a.REFERENCE_NUM = '" & Replace(strLVProposalNo, "'", "''") & "'"
            ' Only the returned DataRow is used; a Nothing result means no matching record and is
            ' reported in the Else branch.
            CovernoteDetailRow = objLVDOC.getSQLDataRow(Sql)
            If IsNothing(CovernoteDetailRow) = False Then

                ' IIf evaluates both arms and then picks one, so the DBNull test decides the
                ' value. Numeric-looking fields such as cubic capacity, cover-note numbers,
                ' registration and engine or chassis numbers default to "0"; text and date fields
                ' default to "".
                objCovernoteDTLS(0).CUBIC_CAPACITY = IIf(IsDBNull(CovernoteDetailRow("CUBIC_CAPACITY")) = True, "0", CovernoteDetailRow("CUBIC_CAPACITY"))
                objCovernoteDTLS(0).COVERNOTE_TYPE = IIf(IsDBNull(CovernoteDetailRow("COVERNOTE_TYPE")) = True, "", CovernoteDetailRow("COVERNOTE_TYPE"))
                objCovernoteDTLS(0).AUTO_COVERNOTE_NO = IIf(IsDBNull(CovernoteDetailRow("AUTO_COVERNOTE_NO")) = True, "0", CovernoteDetailRow("AUTO_COVERNOTE_NO"))
                objCovernoteDTLS(0).MANUAL_COVERNOTE_NO = IIf(IsDBNull(CovernoteDetailRow("MANUAL_COVERNOTE_NO")) = True, "0", CovernoteDetailRow("MANUAL_COVERNOTE_NO"))
                ' Dates are stored as they come from the row; a NULL date becomes an empty string
                ' rather than a date value.
                objCovernoteDTLS(0).DATE_OF_EXPIRY_OF_INSURENCE = IIf(IsDBNull(CovernoteDetailRow("DATE_OF_EXPIRY_OF_INSURENCE")) = True, "", CovernoteDetailRow("DATE_OF_EXPIRY_OF_INSURENCE"))
                objCovernoteDTLS(0).REGISTRATION_MARKS = IIf(IsDBNull(CovernoteDetailRow("REGISTRATION_MARKS")) = True, "0", CovernoteDetailRow("REGISTRATION_MARKS"))
                objCovernoteDTLS(0).REGISTRATION_NO = IIf(IsDBNull(CovernoteDetailRow("REGISTRATION_NO")) = True, "0", CovernoteDetailRow("REGISTRATION_NO"))
                objCovernoteDTLS(0).DATE_OF_ISSUE = IIf(IsDBNull(CovernoteDetailRow("DATE_OF_ISSUE")) = True, "", CovernoteDetailRow("DATE_OF_ISSUE"))
                ' Issue time defaults to "00:00" rather than an empty string, so a missing hour
                ' still prints as a time.
                objCovernoteDTLS(0).TIME_OF_ISSUE = IIf(IsDBNull(CovernoteDetailRow("TIME_OF_ISSUE")) = True, "00:00", CovernoteDetailRow("TIME_OF_ISSUE"))
                objCovernoteDTLS(0).PERIOD_OF_VALIDITY = IIf(IsDBNull(CovernoteDetailRow("PERIOD_OF_VALIDITY")) = True, "", CovernoteDetailRow("PERIOD_OF_VALIDITY"))
                objCovernoteDTLS(0).VEHICLE_MAKE = IIf(IsDBNull(CovernoteDetailRow("vehicle_make")) = True, "", CovernoteDetailRow("vehicle_make"))
                objCovernoteDTLS(0).VEHICLE_MODEL = IIf(IsDBNull(CovernoteDetailRow("vehicle_model")) = True, "", CovernoteDetailRow("vehicle_model"))
                objCovernoteDTLS(0).MANUFACTURE_YEAR = IIf(IsDBNull(CovernoteDetailRow("MANUFACTURE_YEAR")) = True, "", CovernoteDetailRow("MANUFACTURE_YEAR"))
                objCovernoteDTLS(0).GVW = IIf(IsDBNull(CovernoteDetailRow("GVW")) = True, "", CovernoteDetailRow("GVW"))
                objCovernoteDTLS(0).CARRYING_CAPACITY = IIf(IsDBNull(CovernoteDetailRow("carrying_capacity")) = True, "", CovernoteDetailRow("carrying_capacity"))
                objCovernoteDTLS(0).PRODUCT_NAME = IIf(IsDBNull(CovernoteDetailRow("product_name")) = True, "", CovernoteDetailRow("product_name"))
                objCovernoteDTLS(0).ENGINE_NO = IIf(IsDBNull(CovernoteDetailRow("engine_number")) = True, "0", CovernoteDetailRow("engine_number"))
                objCovernoteDTLS(0).CHESSIS_NO = IIf(IsDBNull(CovernoteDetailRow("chassis_number")) = True, "0", CovernoteDetailRow("chassis_number"))
                objCovernoteDTLS(0).NAME_OF_INSURED = IIf(IsDBNull(CovernoteDetailRow("NAME_OF_INSURED")) = True, "", CovernoteDetailRow("NAME_OF_INSURED"))
                objCovernoteDTLS(0).ADDRESS_OF_INSURED = IIf(IsDBNull(CovernoteDetailRow("ADDRESS_OF_INSURED")) = True, "", CovernoteDetailRow("ADDRESS_OF_INSURED"))
                objCovernoteDTLS(0).BRANCH_OFFICE_NAME = IIf(IsDBNull(CovernoteDetailRow("BRANCH_OFFICE_NAME")) = True, "", CovernoteDetailRow("BRANCH_OFFICE_NAME"))

                ' REGD_OFFICE is filled from the vehicle's registration zone column
                ' (a.REGISTRATIONZONE), not from an office table.
                objCovernoteDTLS(0).REGD_OFFICE = IIf(IsDBNull(CovernoteDetailRow("REGISTRATION_ZONE")) = True, "", CovernoteDetailRow("REGISTRATION_ZONE"))

            Else
                ' The proposal number is echoed in the message so the caller can see which
                ' reference found nothing.
                objEndorsementResult.ErrorMsg = "No record found (Covernote Detail) for reference no: " & strLVProposalNo & "!"
            End If

        Catch ex As Exception
            ' The message combines the .NET exception text with the data layer's own ErrorMessage.
            ' objLVDOC is created before the Try, so it is never Nothing here.
            objEndorsementResult.ErrorMsg = ex.Message & "-" & objLVDOC.ErrorMessage & ",Error in webservice (Covernote Detail) while fetching record for CovernoteDetail (GetCovernoteDetailBL)!"
        Finally
            ' Releasing the field here also means the next call cannot see this call's data object
            ' or query text.
            If Not IsNothing(objLVDOC) Then
                objLVDOC = Nothing
            End If
            Sql = Nothing
            CovernoteDetailRow = Nothing
        End Try


        ' Assigned after Finally so the array is attached on success, no-record and exception
        ' paths alike.
        objEndorsementResult.ClsCovernoteDTLS = objCovernoteDTLS
        Return objEndorsementResult

    End Function
    ''' <summary>
    ''' Gets quotation print details for one proposal, following the same pattern as
    ''' GetCovernoteDetailBL but with premium and insured-value columns computed inside the query.
    ''' </summary>
    Friend Function GetQuatationDetailsBL(ByVal strLVProposalNo As String) As GeneralServiceResult
        objLVDOC = New DataObjectClass

        Dim QuatationDetailRow As DataRow
        Dim objQuotationDTLS() As clsQuotationDTLS

        Dim objEndorsementResult As New GeneralServiceResult
        ' One slot only, matching the single row read below.
        ReDim objQuotationDTLS(0)
        Try
            objQuotationDTLS(0) = New clsQuotationDTLS()

            ' As in the cover-note method, this only sets a message and does not stop the query
            ' from running.
            If IsNothing(strLVProposalNo) = True Then
                objEndorsementResult.ErrorMsg = "Invalid Proposal Number."
            End If

            ''Updated on 8  Thu, July  2010 
            Sql = ""
            Sql = " /* Formatted on 2009/07/25 16:19 (Formatter Plus v4.8.8) */ "

            ' The quotation query uses different alias letters from the cover-note query: here d
            ' is N000706_LOV_VIEW and f is the premium breakup, so take care when copying columns
            ' between the two.
            Sql &= "SELECT DISTINCT b.num_polciy_no policy_no, "
            Sql &= "                (SELECT f.nodecap "
            Sql &= "                   FROM confsys.cnfgtr_node_mstr f "
            Sql &= "                  WHERE f.nodeindx = b.txt_product_index) product_name, "
            ' proposer_name is filled from the customer name on the proposal.
            Sql &= "                b.txt_customer_name proposer_name, "
            Sql &= "                b.txt_location_description proposer_address, "
            Sql &= "                a.registrationzone registration_zone, "
            Sql &= "                b.txt_covernote_gen_type covernote_type, "
            ' Both cover-note numbers come from the LOV view, the same source the cover-note
            ' method uses for its auto and manual numbers.
            Sql &= "                d.auto_covernote_no covernote_no, "
            Sql &= "                d.manual_covernote_no manual_covernote_no, "
            Sql &= "                a.registrationnumber registration_number, "
            Sql &= "                a.vehiclemake vehicle_make, a.vehiclemodel model, "
            Sql &= "                a.chassisnumber chassis_number, a.enginenumber engine_number, "
            ' Amounts are returned as text ending in '/-'. In Oracle, concatenating NULL with a
            ' string yields the string, so a NULL base value comes back as '/-' rather than
            ' DBNull, and the "" default below rarely applies to these columns.
            Sql &= "                e.basevalue || '/-' vehicle_idv, "
            Sql &= "                e.electrical || '/-' electrical, "
            Sql &= "                e.nonelectrical || '/-' nonelectrical, "
            Sql &= "                e.trailers || '/-' trailers, e.cng || '/-' cng_unit, "
            Sql &= "                e.lpg || '/-' lpg_unit, "
            ' DECODE turns each NULL component into 0, TRIM turns it into text, and + makes Oracle
            ' convert back to numbers. For example, base 500000, cng 20000, non-electrical 10000
            ' and the rest NULL give 530000, returned as '530000/-'.
            Sql &= "                   TRIM (  TRIM (DECODE (e.basevalue, NULL, 0, e.basevalue)) "
            Sql &= "                         + TRIM (DECODE (e.electrical, NULL, 0, e.electrical)) "
            Sql &= "                         + TRIM (DECODE (e.trailers, NULL, 0, e.trailers)) "
            Sql &= "                         + TRIM (DECODE (e.cng, NULL, 0, e.cng)) "
            Sql &= "                         + TRIM (DECODE (e.lpg, NULL, 0, e.lpg)) "
            Sql &= "                         + TRIM (DECODE (e.nonelectrical, "
            Sql &= "                                         NULL, 0, "
            Sql &= "                                         e.nonelectrical "
            Sql &= "                                        ) "
            Sql &= "                                ) "
            Sql &= "                        ) "
            Sql &= "                || '/-' total_idv, "
            Sql &= "                a.yearofmanufacture mfg_year, "
            Sql &= "                b.num_net_premium || '/-' net_premium, "
            Sql &= "                c.service_tax || '/-' service_tax, "
            ' This sum has no NULL handling, so if either cess is NULL the column is NULL and
            ' EDUCATION_CESS becomes "".
            Sql &= "                (c.education_cess + c.higher_education_cess) education_cess, "
            Sql &= "                b.txt_quotation_number quotation_number, "
            Sql &= "                b.dat_reference_date quotation_date, "
            Sql &= "                a.placeofregistration rto_location, "
            Sql &= "                f.basic_od || '/-' basic_premium_on_vehicle_a, "
            Sql &= "                f.basic_tp || '/-' basic_third_party_liability_b1, "
            Sql &= "                TRIM "
            ' Only the paid-driver amount is formatted with a group-separator mask; TRIM strips
            ' the leading spaces TO_CHAR pads with, e.g. 1234.5 becomes '1,234.50'. A NULL prints
            ' as '.00' under this mask.
            Sql &= "                   (TO_CHAR (DECODE (f.paid_driver, NULL, 0, f.paid_driver), "
            Sql &= "                             '99,99,99,999.99' "
            Sql &= "                            ) "
            ' The doubled quotes put a quoted identifier into the SQL, which keeps the
            ' parentheses, dot and hyphen in the alias; the same exact text must be used to read
            ' the column below.
            Sql &= "                   )  || '/-' ""PAID_DRIVER(ENDT.IMT-28)_B2"", "
            Sql &= "                f.pa_owner || '/-' pa_cover_for_owner_driver_of, "
            ' Liability total is third-party basic plus paid driver plus owner PA cover, each NULL
            ' treated as 0, e.g. 2000 + 50 + 100 = 2150, returned as '2150/-'.
            Sql &= "                   (  TRIM (DECODE (f.basic_tp, NULL, 0, f.basic_tp)) "
            Sql &= "                    + TRIM (DECODE (f.paid_driver, NULL, 0, f.paid_driver)) "
            Sql &= "                    + TRIM (DECODE (f.pa_owner, NULL, 0, f.pa_owner)) "
            Sql &= "                   ) "
            Sql &= "                || '/-' total_liability_premium, "
            ' Package total adds own-damage basic to the liability parts, e.g. 2150 + 8000 =
            ' 10150.
            Sql &= "                (  TRIM (DECODE (f.basic_tp, NULL, 0, f.basic_tp)) "
            Sql &= "                 + TRIM (DECODE (f.paid_driver, NULL, 0, f.paid_driver)) "
            Sql &= "                 + TRIM (DECODE (f.pa_owner, NULL, 0, f.pa_owner)) "
            Sql &= "                 + TRIM (DECODE (f.basic_od, NULL, 0, f.basic_od)) "
            Sql &= "                ) ||'/-' ""TOTAL_PACKAGE_PREMIUM(A+B)"", "
            ' Payable total adds service tax and both cesses to the package total, each NULL
            ' counted as 0, e.g. 10150 + 1045 + 21 + 10 = 11226.
            Sql &= "                   (  TRIM (DECODE (f.basic_tp, NULL, 0, f.basic_tp)) "
            Sql &= "                    + TRIM (DECODE (f.paid_driver, NULL, 0, f.paid_driver)) "
            Sql &= "                    + TRIM (DECODE (f.pa_owner, NULL, 0, f.pa_owner)) "
            Sql &= "                    + TRIM (DECODE (f.basic_od, NULL, 0, f.basic_od)) "
            Sql &= "                    + TRIM (DECODE (c.service_tax, NULL, 0, c.service_tax)) "
            Sql &= "                    + TRIM (DECODE (c.education_cess, "
            Sql &= "                                    NULL, 0, "
            Sql &= "                                    c.education_cess "
            Sql &= "                                   ) "
            Sql &= "                           ) "
            Sql &= "                    + TRIM (DECODE (c.higher_education_cess, "
            Sql &= "                                    NULL, 0, "
            Sql &= "                                    c.higher_education_cess "
            Sql &= "                                   ) "
            Sql &= "                           ) "
            Sql &= "                   ) "
            Sql &= "                || '/-' total_premium_payable "
            Sql &= "           FROM n000706_risk_header a, "
            Sql &= "                gen_prop_information_tab b, "
            Sql &= "                premium_calculation_cess c, "
            Sql &= "                n000706_lov_view d, "
            Sql &= "                n000706_si_breakup e, "
            Sql &= "                n000706_premium_breakup f "
            ' Every joined table must have a row for the same reference number and date, so a
            ' proposal missing cess, insured-value or premium-breakup rows returns no row at all.
            Sql &= "          WHERE a.reference_num = b.num_reference_number "
            Sql &= "            AND a.reference_date = b.dat_reference_date "
            Sql &= "            AND a.reference_num = c.reference_number "
            Sql &= "            AND a.reference_date = c.reference_date "
            Sql &= "            AND a.reference_num = d.proposal_no "
            Sql &= "            AND a.reference_date = d.proposal_date "
            Sql &= "            AND a.reference_num = e.reference_num "
            Sql &= "            AND a.reference_date = e.reference_date "
            Sql &= "            AND a.reference_num = f.reference_num "
            Sql &= "            AND a.reference_date = f.reference_date "
            ' Quotes in the proposal number are doubled to keep it a single SQL string literal.
            Sql &= "            AND a.reference_num =  '" & Replace(strLVProposalNo, "'", "''") & "'"
            ' A Nothing row leads to the no-record message; otherwise each column is copied below.
            QuatationDetailRow = objLVDOC.getSQLDataRow(Sql)
            If IsNothing(QuatationDetailRow) = False Then
                ' Unlike the cover-note method, every quotation field defaults to "" when its
                ' column is DBNull; none uses "0".
                objQuotationDTLS(0).POLICY_NO = IIf(IsDBNull(QuatationDetailRow("POLICY_NO")) = True, "", QuatationDetailRow("POLICY_NO"))
                objQuotationDTLS(0).PRODUCT_NAME = IIf(IsDBNull(QuatationDetailRow("PRODUCT_NAME")) = True, "", QuatationDetailRow("PRODUCT_NAME"))
                objQuotationDTLS(0).PROPOSER_NAME = IIf(IsDBNull(QuatationDetailRow("PROPOSER_NAME")) = True, "", QuatationDetailRow("PROPOSER_NAME"))
                objQuotationDTLS(0).PROPOSER_ADDRESS = IIf(IsDBNull(QuatationDetailRow("PROPOSER_ADDRESS")) = True, "", QuatationDetailRow("PROPOSER_ADDRESS"))
                objQuotationDTLS(0).REGISTRATION_ZONE = IIf(IsDBNull(QuatationDetailRow("REGISTRATION_ZONE")) = True, "", QuatationDetailRow("REGISTRATION_ZONE"))
                objQuotationDTLS(0).COVERNOTE_TYPE = IIf(IsDBNull(QuatationDetailRow("COVERNOTE_TYPE")) = True, "", QuatationDetailRow("COVERNOTE_TYPE"))
                objQuotationDTLS(0).COVERNOTE_NO = IIf(IsDBNull(QuatationDetailRow("COVERNOTE_NO")) = True, "", QuatationDetailRow("COVERNOTE_NO"))
                objQuotationDTLS(0).MANUAL_COVERNOTE_NO = IIf(IsDBNull(QuatationDetailRow("MANUAL_COVERNOTE_NO")) = True, "", QuatationDetailRow("MANUAL_COVERNOTE_NO"))
                objQuotationDTLS(0).REGISTRATION_NUMBER = IIf(IsDBNull(QuatationDetailRow("REGISTRATION_NUMBER")) = True, "", QuatationDetailRow("REGISTRATION_NUMBER"))
                objQuotationDTLS(0).VEHICLE_MAKE = IIf(IsDBNull(QuatationDetailRow("VEHICLE_MAKE")) = True, "", QuatationDetailRow("VEHICLE_MAKE"))
                objQuotationDTLS(0).MODEL = IIf(IsDBNull(QuatationDetailRow("MODEL")) = True, "", QuatationDetailRow("MODEL"))
                objQuotationDTLS(0).CHASSIS_NUMBER = IIf(IsDBNull(QuatationDetailRow("CHASSIS_NUMBER")) = True, "", QuatationDetailRow("CHASSIS_NUMBER"))
                objQuotationDTLS(0).ENGINE_NUMBER = IIf(IsDBNull(QuatationDetailRow("ENGINE_NUMBER")) = True, "", QuatationDetailRow("ENGINE_NUMBER"))
                objQuotationDTLS(0).VEHICLE_IDV = IIf(IsDBNull(QuatationDetailRow("VEHICLE_IDV")) = True, "", QuatationDetailRow("VEHICLE_IDV"))
                objQuotationDTLS(0).ELECTRICAL = IIf(IsDBNull(QuatationDetailRow("ELECTRICAL")) = True, "", QuatationDetailRow("ELECTRICAL"))
                objQuotationDTLS(0).NONELECTRICAL = IIf(IsDBNull(QuatationDetailRow("NONELECTRICAL")) = True, "", QuatationDetailRow("NONELECTRICAL"))
                objQuotationDTLS(0).TRAILERS = IIf(IsDBNull(QuatationDetailRow("TRAILERS")) = True, "", QuatationDetailRow("TRAILERS"))
                objQuotationDTLS(0).CNG_UNIT = IIf(IsDBNull(QuatationDetailRow("CNG_UNIT")) = True, "", QuatationDetailRow("CNG_UNIT"))
                objQuotationDTLS(0).LPG_UNIT = IIf(IsDBNull(QuatationDetailRow("LPG_UNIT")) = True, "", QuatationDetailRow("LPG_UNIT"))
                objQuotationDTLS(0).TOTAL_IDV = IIf(IsDBNull(QuatationDetailRow("TOTAL_IDV")) = True, "", QuatationDetailRow("TOTAL_IDV"))

                objQuotationDTLS(0).MFG_YEAR = IIf(IsDBNull(QuatationDetailRow("MFG_YEAR")) = True, "", QuatationDetailRow("MFG_YEAR"))

                objQuotationDTLS(0).NET_PREMIUM = IIf(IsDBNull(QuatationDetailRow("NET_PREMIUM")) = True, "", QuatationDetailRow("NET_PREMIUM"))

                objQuotationDTLS(0).SERVICE_TAX = IIf(IsDBNull(QuatationDetailRow("SERVICE_TAX")) = True, "", QuatationDetailRow("SERVICE_TAX"))
                objQuotationDTLS(0).EDUCATION_CESS = IIf(IsDBNull(QuatationDetailRow("EDUCATION_CESS")) = True, "", QuatationDetailRow("EDUCATION_CESS"))

                objQuotationDTLS(0).QUOTATION_NUMBER = IIf(IsDBNull(QuatationDetailRow("QUOTATION_NUMBER")) = True, "", QuatationDetailRow("QUOTATION_NUMBER"))
                objQuotationDTLS(0).QUOTATION_DATE = IIf(IsDBNull(QuatationDetailRow("QUOTATION_DATE")) = True, "", QuatationDetailRow("QUOTATION_DATE"))
                objQuotationDTLS(0).RTO_LOCATION = IIf(IsDBNull(QuatationDetailRow("RTO_LOCATION")) = True, "", QuatationDetailRow("RTO_LOCATION"))

                objQuotationDTLS(0).BASIC_PREMIUM_ON_VEHICLE_A = IIf(IsDBNull(QuatationDetailRow("BASIC_PREMIUM_ON_VEHICLE_A")) = True, "", QuatationDetailRow("BASIC_PREMIUM_ON_VEHICLE_A"))
                objQuotationDTLS(0).BASIC_THIRD_PARTY_LIABILITY_B1 = IIf(IsDBNull(QuatationDetailRow("BASIC_THIRD_PARTY_LIABILITY_B1")) = True, "", QuatationDetailRow("BASIC_THIRD_PARTY_LIABILITY_B1"))
                ' The property name replaces the alias's special characters with underscores, but
                ' the row is still read by the exact quoted alias from the query.
                objQuotationDTLS(0).PAID_DRIVER_ENDT_IMT_28_B2 = IIf(IsDBNull(QuatationDetailRow("PAID_DRIVER(ENDT.IMT-28)_B2")) = True, "", QuatationDetailRow("PAID_DRIVER(ENDT.IMT-28)_B2"))
                objQuotationDTLS(0).PA_COVER_FOR_OWNER_DRIVER_OF = IIf(IsDBNull(QuatationDetailRow("PA_COVER_FOR_OWNER_DRIVER_OF")) = True, "", QuatationDetailRow("PA_COVER_FOR_OWNER_DRIVER_OF"))
                objQuotationDTLS(0).TOTAL_LIABILITY_PREMIUM = IIf(IsDBNull(QuatationDetailRow("TOTAL_LIABILITY_PREMIUM")) = True, "", QuatationDetailRow("TOTAL_LIABILITY_PREMIUM"))
                objQuotationDTLS(0).TOTAL_PACKAGE_PREMIUM_AB = IIf(IsDBNull(QuatationDetailRow("TOTAL_PACKAGE_PREMIUM(A+B)")) = True, "", QuatationDetailRow("TOTAL_PACKAGE_PREMIUM(A+B)"))

                ' Because this column is built with || '/-', it is normally present even when all
                ' its parts were NULL, e.g. '0/-'.
                objQuotationDTLS(0).TOTAL_PREMIUM_PAYABLE = IIf(IsDBNull(QuatationDetailRow("TOTAL_PREMIUM_PAYABLE")) = True, "", QuatationDetailRow("TOTAL_PREMIUM_PAYABLE"))
            Else
                ' Reached also when the row exists in the risk header but one of the other five
                ' joined tables has no match.
                objEndorsementResult.ErrorMsg = "No record found (Quatation Details) for reference no: " & strLVProposalNo & "!"
            End If

        Catch ex As Exception
            ' Message combines the exception text with the data layer's ErrorMessage; objLVDOC was
            ' created before the Try, so it is not Nothing here.
            objEndorsementResult.ErrorMsg = ex.Message & "-" & objLVDOC.ErrorMessage & ",Error in webservice for Quatation Details while fetching record for CovernoteDetail (GetQuatationDetailsBL)"
        Finally
            If Not IsNothing(objLVDOC) Then
                objLVDOC = Nothing
            End If
            Sql = Nothing
            QuatationDetailRow = Nothing
        End Try


        ' Attached after Finally so every path, including failures, returns the one-element array
        ' alongside ErrorMsg.
        objEndorsementResult.ClsQuotationDTLS = objQuotationDTLS
        Return objEndorsementResult

    End Function

End Class
