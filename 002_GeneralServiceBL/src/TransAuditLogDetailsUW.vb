''' <summary>
''' Underwriting-specific audit detail writer that TransAuditLog calls after a Success or Failed
''' main-row save. It captures product, mode, block and section identifiers at construction. Given
''' the transaction ID, it sends them with LogType.Info to GenLogging.TransAuditLogDetailsUW.
''' </summary>
Public Class TransAuditLogDetailsUW
    Implements ITransAuditLogDetails

    Private strCVProductIndex As String
    Private strCVProductCode As String
    Private strCVModeOfOperation As String
    Private strCVBlockId As String
    Private strCVSectionId As String
    Private objCVDBUtil As DbUtility.dbutil 'For SP calling (Database Queries)
    Private DBUtilObject As New DbUtility.dbutil 'For SP calling (Database Queries)
    Private DataObject As New DbUtility.DataObjectClass 'For SP calling (Database Queries)

    Public ReadOnly Property ProductIndex() As String
        Get
            Return strCVProductIndex
        End Get
    End Property

    Public ReadOnly Property ProductCode() As String
        Get
            Return strCVProductCode
        End Get
    End Property

    Public ReadOnly Property ModeOfOperation() As String
        Get
            Return strCVModeOfOperation
        End Get
    End Property

    Public ReadOnly Property BlockId() As String
        Get
            Return strCVBlockId
        End Get
    End Property

    Public ReadOnly Property SectionId() As String
        Get
            Return strCVSectionId
        End Get
    End Property
    ''' <summary>
    ''' Values are stored as given, with no validation, and are read back only when the details are
    ''' saved.
    ''' </summary>
    Public Sub New(ByVal ProductIndex As String, _
                   ByVal ProductCode As String, _
                   ByVal ModeOfOperation As String, _
                   ByVal BlockId As String, _
                   ByVal SectionId As String)
        strCVProductIndex = ProductIndex
        strCVProductCode = ProductCode
        strCVModeOfOperation = ModeOfOperation
        strCVBlockId = BlockId
        strCVSectionId = SectionId
    End Sub
    ''' <summary>
    ''' Declared Friend but reachable through the ITransAuditLogDetails interface, which is how
    ''' TransAuditLog calls it. It either returns True or throws. A False result from GenLogging
    ''' becomes an ApplicationException, which the Catch below rewraps, so callers see an outer
    ''' ApplicationException with the first one as InnerException.
    ''' </summary>
    Friend Function SaveTransAuditLogDetails(ByVal TransactionID As String) As Boolean Implements ITransAuditLogDetails.SaveTransAuditLogDetails
        Dim objLVGenLogging As GenLogging
        Dim blnLVTransAuditLogDetailsSaved As Boolean = False
        Dim strLVErrorMsg As String = ""
        Try
            blnLVTransAuditLogDetailsSaved = False
            objLVGenLogging = GenLogging.Instance()
            ' The transaction ID is forwarded unchanged, and no check is made here that it is
            ' non-empty.
            blnLVTransAuditLogDetailsSaved = objLVGenLogging.TransAuditLogDetailsUW(TransactionID, _
                                                                                     ProductIndex, _
                                                                                     ProductCode, _
                                                                                     ModeOfOperation, _
                                                                                     BlockId, _
                                                                                     SectionId, _
                                                                                     LogType.Info)
            If blnLVTransAuditLogDetailsSaved = True Then
                Return True
            Else
                blnLVTransAuditLogDetailsSaved = False
                Throw New ApplicationException("Error from TransAuditLogDetailsUW.SaveTransAuditLogDetails : Error while processing other details of Audit Transaction Log data for UW" & Chr(13) & Chr(10) & strLVErrorMsg)
            End If
        Catch ex As Exception
            blnLVTransAuditLogDetailsSaved = False
            Throw New ApplicationException("Error from TransAuditLogDetailsUW.SaveTransAuditLogDetails : Error while processing other details of Audit Transaction Log data for UW", ex)
        End Try
    End Function

End Class
