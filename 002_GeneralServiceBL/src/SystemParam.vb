' Provides a data-contract holder and a settings object for the service layer. GeneralServiceParam
' works out a base folder from where the running assembly was loaded and maps relative paths under
' it. It also holds mail, SMS, currency and cluster settings as strings, which stay "" until a
' caller assigns them.
Imports System.IO
Imports DbUtility
Imports HCode

''' <summary>
''' These fields have no initializer, so Mode and Message are Nothing until set. Message is private
''' but marked DataMember, and DataContractSerializer still serializes it, so it is included in
''' serialized output even though outside code cannot read it.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class UserDataBaseClass
    Private StrMode As String
    <System.Runtime.Serialization.DataMember()> Public Property Mode() As String
        Get
            Return StrMode
        End Get
        Set(ByVal value As String)
            StrMode = value
        End Set
    End Property
    Private StrMessage As String
    <System.Runtime.Serialization.DataMember()> Private Property Message() As String
        Get
            Return StrMessage
        End Get
        Set(ByVal value As String)
            StrMessage = value
        End Set
    End Property
End Class


Public Class GeneralServiceParam
    Public Sub New()
        ' The constructor takes the assembly's CodeBase URI and turns it into a local path with
        ' backslashes. It then cuts at the last backslash twice, dropping the file name and then
        ' its folder: C:\site\bin\X.dll becomes C:\site\bin, then C:\site, which is stored as
        ' "C:\site\". A path with fewer than two backslashes makes LastIndexOf return -1, and
        ' Substring then throws.
        Dim strLVCodeBaseFileName As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        strLVCodeBaseFileName = New Uri(strLVCodeBaseFileName).LocalPath.Replace("/", "\")
        strLVCodeBaseFileName = strLVCodeBaseFileName.Substring(0, strLVCodeBaseFileName.LastIndexOf("\"))
        strLVCodeBaseFileName = strLVCodeBaseFileName.Substring(0, strLVCodeBaseFileName.LastIndexOf("\"))
        strCVServerMapPath = strLVCodeBaseFileName.Replace("/", "\") + "\"


    End Sub
    ''' <summary>
    ''' Because this is a Default Friend indexer, code in this assembly can write
    ''' param("Config\a.xml"). It concatenates without adding a separator, and the base already ends
    ''' in "\", so the argument should not begin with "\".
    ''' </summary>
    Default Friend ReadOnly Property MapPath(ByVal strLVPath As String) As String
        Get
            Return strCVServerMapPath + strLVPath
        End Get
    End Property
    ''' <summary>
    ''' The "" initializer runs before the constructor body, so the path computed in the constructor
    ''' replaces it.
    ''' </summary>
    Private strCVServerMapPath As String = ""
    Private strCVSystemMailSender As String = ""
    Public Property SystemMailSender() As String
        Get
            Return strCVSystemMailSender
        End Get
        Set(ByVal value As String)
            strCVSystemMailSender = value
        End Set
    End Property
    Private strCVSystemMailServer As String = ""
    Public Property SystemMailServer() As String
        Get
            Return strCVSystemMailServer
        End Get
        Set(ByVal value As String)
            strCVSystemMailServer = value
        End Set
    End Property
    Private strCVSystemSMSServer As String = ""
    Public Property SystemSMSServer() As String
        Get
            Return strCVSystemSMSServer
        End Get
        Set(ByVal value As String)
            strCVSystemSMSServer = value
        End Set
    End Property
    Private strCVSystemSMSUserID As String = ""
    Public Property SystemSMSUserID() As String
        Get
            Return strCVSystemSMSUserID
        End Get
        Set(ByVal value As String)
            strCVSystemSMSUserID = value
        End Set
    End Property
    Private strCVSystemSMSUserPWD As String = ""
    Public Property SystemSMSUserPWD() As String
        Get
            Return strCVSystemSMSUserPWD
        End Get
        Set(ByVal value As String)
            strCVSystemSMSUserPWD = value
        End Set
    End Property
    Private strCVBaseCurrencySymbol As String = ""
    Public Property BaseCurrencySymbol() As String
        Get
            Return strCVBaseCurrencySymbol
        End Get
        Set(ByVal value As String)
            strCVBaseCurrencySymbol = value
        End Set
    End Property
    ''' <summary>
    ''' ClusterSize and EmailPort are kept as strings, and nothing here converts them to numbers.
    ''' </summary>
    Private strCVClusterSize As String = ""
    Public Property ClusterSize() As String
        Get
            Return strCVClusterSize
        End Get
        Set(ByVal value As String)
            strCVClusterSize = value
        End Set
    End Property

    Private strCVEscalMailSender As String = ""
    Public Property EscalationMailSender() As String
        Get
            Return strCVEscalMailSender
        End Get
        Set(ByVal value As String)
            strCVEscalMailSender = value
        End Set
    End Property


    Private strCVEmailAuthPassword As String = ""
    Public Property EmailAuthPassword() As String
        Get
            Return strCVEmailAuthPassword
        End Get
        Set(ByVal value As String)
            strCVEmailAuthPassword = value
        End Set
    End Property

    Private strCVEmailPort As String = ""
    Public Property EmailPort() As String
        Get
            Return strCVEmailPort
        End Get
        Set(ByVal value As String)
            strCVEmailPort = value
        End Set
    End Property

End Class
