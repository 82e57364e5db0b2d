' Holds one duplicate-customer entry as four plain string properties that can be serialized and
' passed between components.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

<Serializable()> _
<DataContract()> _
Public Class LOVDuplicateCustomer
    ''' <summary>
    ''' The fields start as empty strings, so a new instance returns "" from each getter; setters
    ''' store whatever they receive, including Nothing.
    ''' </summary>
    Dim strLVDuplicateCustomerName As String = ""
    Dim strLVDuplicateCustomerCode As String = ""
    Dim strLVDuplicateCustomerFlag As String = ""
    Dim strLVDuplicateCustomerStatus As String = ""


    ''' <summary>
    ''' The data contract serializer writes only the DataMember properties. Deserialization skips
    ''' field initializers, so a member missing from the payload comes back as Nothing rather than
    ''' "".
    ''' </summary>
    <DataMember()> _
     Public Property DuplicateCustomerName() As String
        Get
            Return strLVDuplicateCustomerName
        End Get
        Set(value As String)
            strLVDuplicateCustomerName = value
        End Set
    End Property

    <DataMember()> _
      Public Property DuplicateCustomerCode() As String
        Get
            Return strLVDuplicateCustomerCode
        End Get
        Set(value As String)
            strLVDuplicateCustomerCode = value
        End Set
    End Property


    <DataMember()> _
       Public Property DuplicateCustomerFlag() As String
        Get
            Return strLVDuplicateCustomerFlag
        End Get
        Set(value As String)
            strLVDuplicateCustomerFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Status, like the flag, is free text; nothing here checks or limits its values.
    ''' </summary>
    <DataMember()> _
       Public Property DuplicateCustomerStatus() As String
        Get
            Return strLVDuplicateCustomerStatus
        End Get
        Set(value As String)
            strLVDuplicateCustomerStatus = value
        End Set
    End Property
End Class
