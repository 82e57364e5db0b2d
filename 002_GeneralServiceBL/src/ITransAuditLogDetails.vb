''' <summary>
''' Contract for module-specific audit detail writers, keyed by transaction ID.
''' </summary>
Public Interface ITransAuditLogDetails
    Function SaveTransAuditLogDetails(ByVal TransactionID As String) As Boolean
End Interface
