Imports DbUtility
Imports System.Web
Imports LOGON
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.Mail
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Web.HttpContext
Imports System.Globalization
Imports System.Threading
Imports UnitDefinition
Imports Datedll
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports WorkFlowForApprovalMechanism
Imports System.Reflection

''' <summary>
''' Sends e-mail and SMS messages and records each outcome through
''' DataAccessClass.cfInsertMailSMSStatus. The scheduled service methods in the region below read
''' templates, failure logs and customer tables, then call the three senders.
''' EscalateApprovalAuthority runs approval workflows and hands grouped pending requests to
''' SendEscalationMail, which mails each approver group through SendMailFuncWithAttachment.
''' GenServiceParam must be set, by the second constructor or by the property, before any sender
''' runs, because server names, credentials and the attachment folder all come from it.
''' </summary>
Friend Class MessageUtility

    ''' <summary>
    ''' Culture used by both constructors for the current thread and by the exact date parsing in
    ''' EscalateApprovalAuthority. The constructors make this instance the thread culture and then
    ''' change its short date pattern to dd/MM/yyyy, so the change lands on this object. CDate on
    ''' the thread then reads a day-first string such as 05/03/... as 5 March.
    ''' </summary>
    Dim Fmt As New CultureInfo("en-US", False)
    ''' <summary>
    ''' Source of the mail server, port, credentials, SMS gateway, senders, cluster size and
    ''' attachment folder. It stays Nothing after the parameterless constructor until the
    ''' GenServiceParam setter is called.
    ''' </summary>
    Private objCVGenServiceParam As GeneralServiceParam = Nothing
    ''' <summary>
    ''' Shared data-access object. Every sender logs through it, and the service methods read their
    ''' templates, customer lists and failure logs from it.
    ''' </summary>
    Private objCVDataAccessClass As DbUtility.DataAccessClass = New DbUtility.DataAccessClass()
    ''' <summary>
    ''' Workflow runtime kept for calls made outside a web request and reached through the
    ''' WorkFlowRunTimeObject property; it is typed Object and cast when used.
    ''' </summary>
    Private objCVWorkFlowRunTimeObject As Object
    ''' <summary>
    ''' Manual scheduler service paired with the runtime above, reached through the WorkFlowService
    ''' property.
    ''' </summary>
    Private objCVWorkFlowService As Object
    ''' <summary>
    ''' Parameter carrier for the workflow that EscalateApprovalAuthority starts. A new one is made
    ''' for each request row, and its getGroupArray is read after the run returns.
    ''' </summary>
    Private myWFParms As WorkFlowForApprovalMechanism.clsGetDataFromWeb
    Public objCVHashtableClsGenerateRequest As Hashtable
    ''' <summary>
    ''' Used only to normalise date strings to dd/MM/yyyy before the exact parsing in
    ''' EscalateApprovalAuthority.
    ''' </summary>
    Private dclass As Datedll.DateClass = New Datedll.DateClass()
    Private objCVClsgenerateRequest As ClsGenerateRequest = New ClsGenerateRequest()
    Private objCVDObject As DbUtility.DataObjectClass = New DbUtility.DataObjectClass
    ''' <summary>
    ''' Table of TXT_EMAIL and USERNAME pairs. SendEscalationMail sets it just before calling
    ''' SendMailFuncWithAttachment, which reads it to put each recipient's name into the body. While
    ''' it is Nothing, that function sends the body unchanged.
    ''' </summary>
    Private objCVMailIdNameDataTable As DataTable = Nothing

    ''' <summary>
    ''' Makes the calling thread use en-US with a dd/MM/yyyy short date pattern, which the CDate
    ''' conversions of stored dates in the birthday and custom-message methods rely on.
    ''' GenServiceParam stays Nothing here and must be assigned before sending.
    ''' </summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Fmt
        Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
    End Sub

    ''' <summary>
    ''' Same thread culture setup as the parameterless constructor, plus storing the configuration
    ''' that every sender reads.
    ''' </summary>
    Public Sub New(ByVal objLVGeneralServiceParam As GeneralServiceParam)
        Threading.Thread.CurrentThread.CurrentCulture = Fmt
        Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        objCVGenServiceParam = objLVGeneralServiceParam
    End Sub
    ''' <summary>
    ''' Property which return object of GeneralServiceParam class.
    ''' </summary>
    ''' <value>GeneralServiceParam</value>
    ''' <returns>GeneralServiceParam</returns>
    ''' <remarks></remarks>
    Friend Property GenServiceParam() As GeneralServiceParam
        Private Get
            ' Readable only inside the class; outside callers can only assign it. Reading a member
            ' of it while it is unset throws a NullReferenceException.
            Return objCVGenServiceParam
        End Get
        Set(ByVal value As GeneralServiceParam)
            objCVGenServiceParam = value
        End Set
    End Property
    ''' <summary>
    ''' Function that can be used to send mail to required user.
    ''' </summary>
    ''' <param name="receipient">Receipient's mail Id</param>
    ''' <param name="fromuser">Sender's mail Id</param>
    ''' <param name="subject">Mail Subject</param>
    ''' <param name="mailbody">Mail Body</param>
    ''' <param name="attachfiles">Attach file (if not Required then - pass it as Blank)</param>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendMailFunc(ByVal receipient As String, _
                           ByVal fromuser As String, _
                           ByVal subject As String, _
                           ByVal mailbody As String, _
                           ByVal attachfiles As String, Optional ByVal strCCUser As String = "") As String
        ' Sends one message to each comma-separated address in receipient, reusing a single
        ' MailMessage and changing only its To field between sends. attachfiles holds text
        ' content, not a path; it is written to a temporary .htm file and attached. Each address
        ' gets its own S or F row in the status log. The returned string is the status of the last
        ' address tried, so an earlier failure is hidden when a later address succeeds.
        Dim strLVReceipients As String()
        Dim strLVStatus As String = ""
        Dim strLVmailto As String = ""
        Dim strLVguid As String = ""
        Dim strLVattachfiles As String = ""
        Try
            Dim mymail As New MailMessage()

            ' SmtpMail.SmtpServer is a Shared setting of System.Web.Mail, so the server chosen
            ' here applies to every send in the process until the next assignment.
            SmtpMail.SmtpServer = GenServiceParam.SystemMailServer()

            ' strCCUser defaults to an empty string. Any non-blank value goes on the Cc line of
            ' every per-recipient send, so with two addresses in receipient the Cc address
            ' receives two copies.
            If strCCUser.Trim() <> "" Then
                mymail.Cc = strCCUser
            End If
            ' The body is plain text here, unlike SendNotificationMail, which sends HTML.
            mymail.BodyFormat = MailFormat.Text
            mymail.From = fromuser
            mymail.Subject = subject
            mymail.Body = mailbody


            ' These CDO configuration fields make the send authenticate with the sender address as
            ' the user name and the configured password, on the configured port, over SSL.
            ' System.Web.Mail passes them to CDO together with the message.
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1") 'basic (clear text) authentication 
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", fromuser)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", GenServiceParam.EmailAuthPassword)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", GenServiceParam.EmailPort()) '25 or 26 or 465
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true") 'Use of SSL 

            ' A fresh GUID names the temporary file so that separate calls write separate files.
            ' The same GUID is used after the send loop to find and delete that file.
            If attachfiles <> "" Then
                ' Any failure while creating or attaching the file is swallowed, and the mail goes
                ' out without the attachment. strLVattachfiles may still hold the path that is
                ' then logged.
                Try
                    strLVguid = Guid.NewGuid.ToString()

                    ' A leading comma is dropped, so ",<p>text</p>" is written as "<p>text</p>".
                    If attachfiles.StartsWith(",") Then
                        attachfiles = attachfiles.Substring(1)
                    End If
                    Dim fs As FileStream = File.Create(GenServiceParam("attach/" & strLVguid & ".htm"))
                    strLVattachfiles = GenServiceParam("attach/" & strLVguid & ".htm")
                    Dim info As New ASCIIEncoding()
                    ' ASCIIEncoding replaces every character outside 7-bit ASCII with '?', so
                    ' accented or non-Latin text arrives altered in the attachment.
                    fs.Write(info.GetBytes(attachfiles), 0, info.GetBytes(attachfiles).Length)
                    fs.Close()
                    Dim attachment1 As New MailAttachment(strLVattachfiles)
                    mymail.Attachments.Add(attachment1)
                Catch ex As Exception
                End Try
            End If
            If (receipient <> "") Then
                strLVReceipients = receipient.Split(CType(",", Char))

            End If
            For Each strLVstrCustomerMailAdd As String In strLVReceipients
                If (strLVstrCustomerMailAdd <> "") Then
                    strLVmailto = strLVstrCustomerMailAdd
                    ' Each address is trimmed and lower-cased for To, while the log row keeps the
                    ' original case.
                    mymail.To = strLVstrCustomerMailAdd.Trim().ToLower().ToString()
                    Try
                        ' The same message object, attachment included, is sent once per address
                        ' with only To changed, so every recipient gets an identical message.
                        SmtpMail.Send(mymail)
                        strLVStatus = "Mail sent successfully."
                        ' Success row of type M with flag S, carrying the attachment path and the
                        ' full body. SendServiceMail reads type M rows back through
                        ' cfGetMessageDeliveryFailureDetails.
                        objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVstrCustomerMailAdd.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "S", System.DateTime.Now, "", strLVStatus)
                    Catch ex As Exception
                        ' A failed address changes only the status and its log row; the loop
                        ' carries on with the next address.
                        strLVStatus = "ERROR:" & ex.Message
                        objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVstrCustomerMailAdd.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
                    End Try
                End If
            Next
            ' Cleanup scans the whole attachment folder for the one GUID-named file. It runs only
            ' after the send loop completes without an uncaught exception.
            If attachfiles <> "" Then
                Dim dir As New DirectoryInfo(GenServiceParam("attach"))
                For Each file As FileInfo In dir.GetFiles()
                    If file.Name = strLVguid & ".htm" Then
                        file.Delete()
                    End If
                Next
            End If
        Catch ex As Exception
            ' An outer failure, such as unset configuration or a missing attachment folder, is
            ' logged once against the last address reached, which is empty if no address was
            ' reached.
            strLVStatus = "ERROR:" & ex.Message
            objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVmailto.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
        End Try
        Return strLVStatus
    End Function
    ''' <summary>
    ''' Function that can be used to send mail to user with attachments
    ''' </summary>
    ''' <param name="receipient">Receipient's mail Id</param>
    ''' <param name="fromuser">Sender's mail Id</param>
    ''' <param name="subject">Mail Subject</param>
    ''' <param name="mailbody">Mail Body</param>
    ''' <param name="attachfilesArray">Files to attach</param>
    ''' <param name="attachfilenamesArray">Attached Files Names</param>
    ''' <param name="strCCUser">Custom user</param>
    ''' <param name="IsBodyHtml">Defines whether Mail Body is HTML or Text based.</param>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendMailFuncWithAttachment(ByVal receipient As String, _
                          ByVal fromuser As String, _
                          ByVal subject As String, _
                          ByVal mailbody As String, _
                          ByVal attachfilesArray As String(), ByVal attachfilenamesArray As String(), Optional ByVal strCCUser As String = "", Optional ByVal IsBodyHtml As Boolean = False, Optional ByVal IsImageAttachmentRequired As Boolean = True) As String


        ' Contents and names arrive as parallel arrays: entry i of attachfilesArray is written to
        ' a file named from entry i of attachfilenamesArray. The names array must therefore be at
        ' least as long. A shorter one raises inside the attachment Try, and the remaining
        ' attachments, including the images, are dropped.
        Dim objLVAttachFiles, objLVAttachFilesNames As ArrayList

        If Not IsNothing(attachfilesArray) Then
            objLVAttachFiles = New ArrayList()
            For Each strLVAttachFile As String In attachfilesArray
                objLVAttachFiles.Add(strLVAttachFile)
            Next
        End If
        If Not IsNothing(attachfilenamesArray) Then
            objLVAttachFilesNames = New ArrayList()
            For Each strLVAttachFilesNames As String In attachfilenamesArray
                objLVAttachFilesNames.Add(strLVAttachFilesNames)
            Next
        End If
        Dim strLVReceipients As String()
        Dim strLVStatus As String = ""
        Dim strLVmailto As String = ""
        Dim strLVattachfiles As String = ""
        Dim iLocalMailCount As Integer = 0
        Dim iLocalCounter As Integer = 0
        ' Collects the base names of the files written, so the cleanup after sending deletes
        ' exactly those files.
        Dim arrFilePath As ArrayList = New ArrayList()
        Dim strLVSEQ As String = ""
        Dim strUserName As String = Nothing
        ' Snapshot of the name table set by SendEscalationMail. When it is present, each
        ' recipient's USERNAME is put into the body before that recipient's send.
        Dim DtMailAddress As DataTable = objCVMailIdNameDataTable
        Try
            Dim mymail As New MailMessage()

            SmtpMail.SmtpServer = GenServiceParam.SystemMailServer()


            ' Unlike SendMailFunc, this method accepts a Nothing strCCUser.
            If Not IsNothing(strCCUser) Then
                If strCCUser.Trim() <> "" Then
                    mymail.Cc = strCCUser
                End If

            End If


            mymail.BodyFormat = MailFormat.Text
            mymail.From = fromuser
            mymail.Subject = subject
            mymail.Body = mailbody


            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1") 'basic (clear text) authentication 
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", fromuser)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", GenServiceParam.EmailAuthPassword)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", GenServiceParam.EmailPort()) '25 or 26 or 465
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true") 'Use of SSL 

            If Not IsNothing(objLVAttachFiles) AndAlso objLVAttachFiles.Count > 0 Then
                Try
                    For iLocalCounter = 0 To objLVAttachFiles.Count() - 1
                        If Not IsNothing(objLVAttachFiles(iLocalCounter)) Then
                            Dim objLVGuid As Guid = Guid.NewGuid()
                            ' Each attachment's file name gets a suffix from the SeqNum column of
                            ' the first row of cfGetWFAttachmentDocSeqNumber, queried for each
                            ' attachment. With the name PendingForApproval and SeqNum 57, the file
                            ' is PendingForApproval_T57.htm. If no table comes back, the suffix
                            ' from the previous attachment, or the initial empty one, is reused.
                            If Not IsNothing(objCVDataAccessClass.cfGetWFAttachmentDocSeqNumber()) Then
                                If Not IsNothing(objCVDataAccessClass.cfGetWFAttachmentDocSeqNumber().Rows(0)("SeqNum")) Then
                                    strLVSEQ = objCVDataAccessClass.cfGetWFAttachmentDocSeqNumber().Rows(0)("SeqNum").ToString()
                                End If
                            End If
                            Dim fs As FileStream = File.Create(GenServiceParam("attach/" & objLVAttachFilesNames(iLocalCounter) & "_T" & strLVSEQ & ".htm"))
                            strLVattachfiles = GenServiceParam("attach/" & objLVAttachFilesNames(iLocalCounter) & "_T" & strLVSEQ & ".htm")
                            arrFilePath.Add(objLVAttachFilesNames(iLocalCounter) & "_T" & strLVSEQ)
                            Dim info As New ASCIIEncoding()
                            ' The content is written as ASCII, so characters outside 7-bit ASCII
                            ' become '?'.
                            fs.Write(info.GetBytes(objLVAttachFiles(iLocalCounter)), 0, info.GetBytes(objLVAttachFiles(iLocalCounter)).Length)
                            fs.Close()
                            Dim attachment1 As New MailAttachment(strLVattachfiles)
                            mymail.Attachments.Add(attachment1)
                        End If
                    Next

                    ' The two image files from the attachment folder are added only when this flag
                    ' is set and at least one content attachment was supplied, because this block
                    ' sits inside the attachment check. SendEscalationMail passes False.
                    If IsImageAttachmentRequired Then
                        Dim attachment3 As New MailAttachment(GenServiceParam("attach/INS_Co_Img.gif"))
                        mymail.Attachments.Add(attachment3)
                        Dim attachment4 As New MailAttachment(GenServiceParam("attach/Signature.JPG"))
                        mymail.Attachments.Add(attachment4)
                    End If

                Catch ex As Exception
                End Try

            End If

            If (receipient <> "") Then
                strLVReceipients = receipient.Split(CType(",", Char))

            End If
            If Not IsNothing(strLVReceipients) And strLVReceipients.Count > 0 Then

                For Each strLVstrCustomerMailAdd As String In strLVReceipients
                    If (strLVstrCustomerMailAdd <> "") Then
                        strLVmailto = strLVstrCustomerMailAdd
                        mymail.To = strLVstrCustomerMailAdd.Trim().ToLower().ToString()
                        ' Per-recipient personalisation: the row whose TXT_EMAIL equals the
                        ' untrimmed address is found, its USERNAME replaces "A@B@c$D", and the
                        ' HTML flag is applied. For the body "Dear A@B@c$D" and USERNAME user1,
                        ' the message sent reads "Dear user1". With no matching row, dv(0) throws,
                        ' and the outer Catch logs the failure and skips the remaining addresses.
                        If DtMailAddress IsNot Nothing Then
                            Dim dv As New DataView
                            dv = DtMailAddress.DefaultView
                            ' The filter uses the address exactly as written in the recipient
                            ' list, so its case and spacing must match the table.
                            ' SendEscalationMail builds both the list and the table from the same
                            ' column values, which keeps them aligned.
                            dv.RowFilter = "TXT_EMAIL='" & strLVstrCustomerMailAdd & "'"
                            strUserName = dv(0)("USERNAME").ToString()
                            mailbody = mailbody.Replace("A@B@c$D", strUserName)
                            mymail.Body = mailbody
                            If IsBodyHtml Then
                                ' Once switched to HTML, the format is not set back, so later
                                ' recipients in this call also get HTML. It starts as Text above.
                                mymail.BodyFormat = MailFormat.Html
                            End If

                        End If
                        Try
                            SmtpMail.Send(mymail)
                            ' Success is not written to the status log here, unlike SendMailFunc;
                            ' only failures are logged in this method.
                            strLVStatus = "Mail sent successfully."
                            ' The name is swapped back to "A@B@c$D" after each send, on success or
                            ' failure, so the next address starts from the template body again.
                            If Not IsNothing(strUserName) Then
                                mailbody = mailbody.Replace(strUserName, "A@B@c$D")
                            End If
                        Catch ex As Exception
                            strLVStatus = "ERROR:" & ex.Message
                            objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVstrCustomerMailAdd.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
                            If Not IsNothing(strUserName) Then
                                mailbody = mailbody.Replace(strUserName, "A@B@c$D")
                            End If
                        End Try
                    End If
                Next

                ' Cleanup compares every file in the attachment folder with each recorded base
                ' name plus .htm and deletes the matches. It runs only inside the recipient block
                ' and only when no uncaught error occurred.
                If Not IsNothing(objLVAttachFiles) AndAlso objLVAttachFiles.Count > 0 Then
                    Dim dir As New DirectoryInfo(GenServiceParam("attach"))
                    For Each file As FileInfo In dir.GetFiles()
                        For iLocalMailCount = 0 To arrFilePath.Count - 1
                            If file.Name = arrFilePath(iLocalMailCount) & ".htm" Then
                                file.Delete()
                            End If
                        Next

                    Next

                End If


            End If
        Catch ex As Exception
            ' Any uncaught error, including a failed name lookup, is logged once against the last
            ' address reached.
            strLVStatus = "ERROR:" & ex.Message
            objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVmailto.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
        End Try
        Return strLVStatus
    End Function
    Friend Function SendNotificationMail(ByVal receipient As String, _
                      ByVal fromuser As String, _
                      ByVal subject As String, _
                      ByVal mailbody As String, _
                      ByVal strattachfilesArr As String(), _
                      ByVal strattachfilesnameArr As String(), Optional ByVal strCCUser As String = "") As String
        ' Unlike the other two mail senders, this method writes attachment files under exactly the
        ' given names, with no GUID or sequence suffix. The body is always HTML. Attachments are
        ' chosen by scanning the folder for those names after writing. Success and failure are
        ' both logged per address, and the returned status is that of the last address.
        Dim strLVReceipients As String()
        Dim strLVStatus As String = ""
        Dim strLVmailto As String = ""
        Dim strLVguid As String = ""
        Dim strLVattachfiles As String = ""
        Dim myByteArray As Byte()()
        Dim objLVAttachListNames As ArrayList
        ' This is built before the Try, so if GenServiceParam is unset the exception reaches the
        ' caller instead of producing an ERROR status.
        Dim dir As DirectoryInfo = New DirectoryInfo(GenServiceParam("attach"))
        Dim strLVattachfiles_len As Integer = 0
        Dim delLocalCounter As Integer = 0

        ' One slot is made per content string. If strattachfilesArr is Nothing or empty, the array
        ' stays Nothing and no files are written.
        If Not IsNothing(strattachfilesArr) AndAlso strattachfilesArr.Count > 0 Then
            '**declare byte array which have length for one dimension of jagged array = count of total attachment
            ReDim myByteArray(strattachfilesArr.Count() - 1)
        End If

        Try

            Dim encoding As New ASCIIEncoding()
            Dim iLocalCounter As Integer

            If Not IsNothing(strattachfilesnameArr) Then
                objLVAttachListNames = New ArrayList()
                For Each strLVAttachFilesNames As String In strattachfilesnameArr
                    objLVAttachListNames.Add(strLVAttachFilesNames)
                Next
            End If
            If Not IsNothing(strattachfilesArr) AndAlso strattachfilesArr.Count > 0 Then
                ' Every content string is converted to ASCII bytes before the mail object exists;
                ' characters outside 7-bit ASCII become '?'.
                For iLocalCounter = 0 To strattachfilesArr.Count() - 1
                    '**At index location of Array "myByteArray" it will hold character (byte values of "CHARACTER" at located of iLocalCounter)
                    myByteArray(iLocalCounter) = encoding.GetBytes(strattachfilesArr(iLocalCounter))
                Next
            End If

            Dim iLocalIndex As Integer = 0
            Dim mymail As New MailMessage()

            SmtpMail.SmtpServer = GenServiceParam.SystemMailServer()

            If strCCUser.Trim() <> "" Then
                mymail.Cc = strCCUser
            End If

            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1") 'basic (clear text) authentication 
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", fromuser)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", GenServiceParam.EmailAuthPassword)
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", GenServiceParam.EmailPort()) '25 or 26 or 465
            mymail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true") 'Use of SSL 

            ' The body format is HTML for every send from this method.
            mymail.BodyFormat = MailFormat.Html
            mymail.From = fromuser
            mymail.Subject = subject
            mymail.Body = mailbody

            ' Each byte array is written to the attachment folder under the name at the same index
            ' in strattachfilesnameArr. A failure on one file, including a missing name, is
            ' swallowed, and the other files are still written.
            If Not IsNothing(myByteArray) AndAlso myByteArray.Length > 0 Then
                For iLocalIndex = 0 To myByteArray.Count() - 1
                    Dim objEncoding As ASCIIEncoding = New ASCIIEncoding()
                    If Not IsNothing(myByteArray(iLocalIndex)) Then


                        Try


                            Dim myFileStream As FileStream = File.Create(GenServiceParam("attach/" & objLVAttachListNames(iLocalIndex)))

                            myFileStream.Write(myByteArray(iLocalIndex), 0, myByteArray(iLocalIndex).Length)

                            myFileStream.Close()
                            myFileStream.Dispose()
                        Catch ex As Exception
                        End Try

                    End If


                Next iLocalIndex
            End If

            ' Attachments are chosen by matching folder file names against the name list. A listed
            ' name is attached whenever a file of that name exists there, whether this call wrote
            ' it or it was already present.
            If Not IsNothing(objLVAttachListNames) Then


                For Each file As FileInfo In dir.GetFiles()
                    For delLocalCounter = 0 To objLVAttachListNames.Count - 1
                        If file.Name = objLVAttachListNames(delLocalCounter).ToString() Then
                            Try
                                Dim attachment1 As New MailAttachment(GenServiceParam("attach/" & file.Name))
                                mymail.Attachments.Add(attachment1)
                            Catch ex As Exception

                            End Try


                        End If
                    Next
                Next
            End If
            ' Empty entries between commas are skipped inside the loop; every other entry is
            ' trimmed and lower-cased for To.
            Dim strLVSplitString As String = receipient
            strLVReceipients = strLVSplitString.Split(CType(",", Char))
            For Each strLVstrCustomerMailAdd As String In strLVReceipients
                If (strLVstrCustomerMailAdd <> "") Then
                    strLVmailto = strLVstrCustomerMailAdd
                    mymail.To = strLVstrCustomerMailAdd.Trim().ToLower().ToString()
                    Try
                        SmtpMail.Send(mymail)
                        strLVStatus = "Mail sent successfully."
                        objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVstrCustomerMailAdd.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "S", System.DateTime.Now, "", strLVStatus)
                    Catch ex As Exception
                        strLVStatus = "ERROR:" & ex.Message
                        objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVstrCustomerMailAdd.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
                    End Try
                End If
            Next

            ' Files matching the name list are deleted after sending, each delete in its own Try
            ' so that one locked file does not stop the rest. A file with a listed name that
            ' existed before the call is also removed.
            If Not IsNothing(objLVAttachListNames) Then

                For Each file As FileInfo In dir.GetFiles()
                    For delLocalCounter = 0 To objLVAttachListNames.Count - 1
                        If file.Name = objLVAttachListNames(delLocalCounter).ToString() Then
                            Try
                                file.Delete()
                            Catch ex As Exception
                            End Try

                        End If
                    Next
                Next

            End If
        Catch ex As Exception
            strLVStatus = "ERROR:" & ex.Message
            objCVDataAccessClass.cfInsertMailSMSStatus("M", strLVmailto.Trim().ToString(), fromuser, subject, strLVattachfiles, "", mailbody, "", "F", System.DateTime.Now, "", strLVStatus)
        End Try
        Return strLVStatus
    End Function
    Friend Function SendSMS(ByVal strLVMobileNo As String, _
                            ByVal strLVMsg As String) As String
        ' Sends one SMS with an HTTP GET to the configured gateway, with user, password, phone
        ' number and text appended as given as query parameters. Any response that HttpWebRequest
        ' accepts counts as sent. GetResponse throws a WebException for error HTTP statuses and
        ' for network failures, which becomes an ERROR status. Both outcomes are logged as type S.
        Dim res As HttpWebResponse
        Dim req As HttpWebRequest
        Dim strLVStatus As String = ""
        Dim strLVsmsserver As String = ""
        Dim strLVsmsuserid As String = ""
        Dim strLVsmsuserpwd As String = ""
        Dim strLVsmsto As String = ""

        Try
            strLVsmsserver = GenServiceParam.SystemSMSServer()
            strLVsmsuserid = GenServiceParam.SystemSMSUserID()
            strLVsmsuserpwd = GenServiceParam.SystemSMSUserPWD()
            strLVsmsto = "http://" & strLVsmsserver & "/?user=" & strLVsmsuserid & "&password=" & strLVsmsuserpwd & "&PhoneNumber=" & strLVMobileNo & "&Text=" & strLVMsg
            req = DirectCast(System.Net.WebRequest.Create(strLVsmsto), HttpWebRequest)
            res = DirectCast(req.GetResponse(), HttpWebResponse)
            ' The returned text ends with a period, while the logged message does not.
            ' SendServiceSMS compares against the returned text, so it must stay exactly "Message
            ' sent successfully.".
            strLVStatus = "Message sent successfully."
            objCVDataAccessClass.cfInsertMailSMSStatus("S", strLVMobileNo.Trim().ToString(), "", "", "", "", strLVMsg, "", "S", System.DateTime.Now, "", "Message sent successfully")
        Catch ex As Exception
            strLVStatus = "ERROR:" & ex.Message
            objCVDataAccessClass.cfInsertMailSMSStatus("S", strLVMobileNo.Trim().ToString(), "", "", "", "", strLVMsg, "", "F", System.DateTime.Now, "", strLVStatus)
        Finally
            ' The response is closed in Finally, so it is released on both outcomes; it is Nothing
            ' when GetResponse threw.
            req = Nothing
            If Not IsNothing(res) Then
                res.Close()
                res = Nothing
            End If
        End Try
        Return strLVStatus
    End Function

#Region " SMS and Email Service "
    ''' <summary>
    ''' Function to send failure mail to designated user
    ''' </summary>
    ''' <returns>Functions returns Status as string after failure mail is sent</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceMail() As String
        ' Retries the mail rows that cfGetMessageDeliveryFailureDetails returns for type M. Each
        ' row with a non-empty recipient is re-sent through SendMailFunc with its stored sender,
        ' subject, body and attachment value. The row is then passed, by recipient, sender and
        ' DT_TIME, to the update call on success or to the delete call otherwise. The return value
        ' stays empty unless an exception escapes, so it tells the caller nothing about individual
        ' retries.
        Dim strLVStatus As String = ""
        Dim DtTblMailDelFailureDetails As DataTable = New DataTable()
        Dim strLVreceipient As String = ""
        Dim strLVfromuser As String = ""
        Dim strLVsubject As String = ""
        Dim strLVmailbody As String = ""
        Dim strLVTime As String = ""
        Dim strLVattachfiles As String = ""
        Dim strLVErrorMsg As String = ""

        Try
            DtTblMailDelFailureDetails = objCVDataAccessClass.cfGetMessageDeliveryFailureDetails("M")
            If Not IsNothing(DtTblMailDelFailureDetails) AndAlso DtTblMailDelFailureDetails.Rows.Count > 0 Then
                For Each drLVMailDelFailureDetails As DataRow In DtTblMailDelFailureDetails.Rows
                    ' The fields are reset for each row, so a null column never inherits the
                    ' previous row's value.
                    strLVreceipient = "" : strLVfromuser = "" : strLVsubject = "" : strLVmailbody = "" : strLVattachfiles = "" : strLVTime = ""
                    If Not IsDBNull(drLVMailDelFailureDetails("TXT_MESSAGE_TO")) Then
                        ' Rows whose recipient is null or empty are skipped entirely; no update or
                        ' delete is issued for them.
                        If Not IsNothing(drLVMailDelFailureDetails("TXT_MESSAGE_TO")) AndAlso drLVMailDelFailureDetails("TXT_MESSAGE_TO") <> "" Then
                            strLVreceipient = drLVMailDelFailureDetails("TXT_MESSAGE_TO").ToString()
                        End If
                        If strLVreceipient <> "" Then
                            If Not IsDBNull(drLVMailDelFailureDetails("TXT_MESSAGE_FROM")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("TXT_MESSAGE_FROM")) AndAlso drLVMailDelFailureDetails("TXT_MESSAGE_FROM") <> "" Then
                                    strLVfromuser = drLVMailDelFailureDetails("TXT_MESSAGE_FROM").ToString()
                                End If
                            End If
                            If Not IsDBNull(drLVMailDelFailureDetails("TXT_SUBJECT")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("TXT_SUBJECT")) AndAlso drLVMailDelFailureDetails("TXT_SUBJECT") <> "" Then
                                    strLVsubject = drLVMailDelFailureDetails("TXT_SUBJECT").ToString()
                                End If
                            End If
                            If Not IsDBNull(drLVMailDelFailureDetails("TXT_MESSAGE_BODY")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("TXT_MESSAGE_BODY")) AndAlso drLVMailDelFailureDetails("TXT_MESSAGE_BODY") <> "" Then
                                    strLVmailbody = drLVMailDelFailureDetails("TXT_MESSAGE_BODY").ToString()
                                End If
                            End If
                            If Not IsDBNull(drLVMailDelFailureDetails("TXT_ATTACHMENTDOC")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("TXT_ATTACHMENTDOC")) AndAlso drLVMailDelFailureDetails("TXT_ATTACHMENTDOC") <> "" Then
                                    strLVattachfiles = drLVMailDelFailureDetails("TXT_ATTACHMENTDOC").ToString()
                                End If
                            End If
                            ' DT_TIME is passed on as the text its ToString gives under the thread
                            ' culture, together with the recipient and sender, to the update or
                            ' delete call.
                            If Not IsDBNull(drLVMailDelFailureDetails("DT_TIME")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("DT_TIME")) Then
                                    strLVTime = drLVMailDelFailureDetails("DT_TIME").ToString()
                                End If

                            End If
                            ' SendMailFunc writes its own S or F log row for this attempt. The
                            ' stored attachment value is passed as attachfiles, which SendMailFunc
                            ' writes out as file content.
                            strLVErrorMsg = SendMailFunc(strLVreceipient, strLVfromuser, strLVsubject, strLVmailbody, strLVattachfiles, "")
                            ' This is an exact text match against SendMailFunc's success message;
                            ' rewording that message would send every retry down the delete
                            ' branch. For a row with several addresses, the result is that of the
                            ' last address.
                            If strLVErrorMsg = "Mail sent successfully." Then
                                objCVDataAccessClass.cfUpdateServiceFailureMail(strLVreceipient, strLVfromuser, strLVTime, "")
                            Else
                                objCVDataAccessClass.cfDeleteServiceFailureMail(strLVreceipient, strLVfromuser, strLVTime, "")
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            strLVStatus = "ERROR:" & ex.Message
        End Try
        Return strLVStatus
    End Function
    ''' <summary>
    ''' Function that send birth day sms to customers
    ''' </summary>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceBirthDaySMS() As String
        ' Sends the birthday SMS text from the first row of cfGetBirthdayMessageDetails to each
        ' customer from cfGetCustomerDetails whose birth day and month equal today's. It does so
        ' only when that first row has TXT_IS_SMS set to Y and the customer has a mobile number.
        ' The return value is the status of the last SMS sent, or empty if none was sent.
        Dim strLVstatus As String = ""
        Dim DtTblMessageDetails As DataTable = New DataTable()
        Dim DtTblCustomerDetails As DataTable = New DataTable()
        Dim strLVsmssent As String = ""
        Dim strLVsmsbody As String = ""
        Dim strLVmobilenum As String = ""

        Try
            DtTblMessageDetails = objCVDataAccessClass.cfGetBirthdayMessageDetails()
            If Not IsNothing(DtTblMessageDetails) AndAlso DtTblMessageDetails.Rows.Count > 0 Then
                If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY")) Then
                    If Not IsNothing(DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY")) And DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY") <> "" Then
                        strLVsmsbody = DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY").ToString()
                    End If
                End If
                DtTblCustomerDetails = Nothing
                DtTblCustomerDetails = objCVDataAccessClass.cfGetCustomerDetails()
                If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                    For Each drLVCustomerDetails As DataRow In DtTblCustomerDetails.Rows
                        If Not IsDBNull(drLVCustomerDetails("DAT_BIRTH_DT")) Then
                            ' Day and month are compared as unpadded "d/M" text on both sides, so
                            ' a birth date stored as 05/03/... gives "5/3" and matches on 5 March.
                            ' CDate parses the ToString form under the thread culture set by the
                            ' constructor. A 29 February birthday matches only in leap years.
                            If CDate(drLVCustomerDetails("DAT_BIRTH_DT").ToString()).Day.ToString() & "/" & CDate(drLVCustomerDetails("DAT_BIRTH_DT").ToString()).Month.ToString() = System.DateTime.Now.Day.ToString() & "/" & System.DateTime.Now.Month.ToString() Then
                                ' The SMS flag comes from the template row and is checked for each
                                ' customer; with TXT_IS_SMS other than Y, no SMS is sent to
                                ' anyone.
                                If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_IS_SMS")) Then
                                    If DtTblMessageDetails.Rows(0)("TXT_IS_SMS").ToString() = "Y" Then
                                        If Not IsDBNull(drLVCustomerDetails("TXT_MOBILE")) Then
                                            strLVmobilenum = drLVCustomerDetails("TXT_MOBILE").ToString()
                                            strLVstatus = SendSMS(strLVmobilenum, strLVsmsbody)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            strLVstatus = "ERROR:" & ex.Message
        End Try
        Return strLVstatus
    End Function
    ''' <summary>
    ''' Function that sends birth day mail to customers
    ''' </summary>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceBirthDayMail() As String
        ' Mail counterpart of SendServiceBirthDaySMS. It uses the same template row and birthday
        ' test, gated by TXT_IS_MAIL, and sends the template's body, subject and attachment text
        ' through SendMailFunc. Mail goes from the configured system sender to each matching
        ' customer's lower-cased address.
        Dim strLVstatus As String = ""
        Dim DtTblMessageDetails As DataTable = New DataTable()
        Dim DtTblCustomerDetails As DataTable = New DataTable()
        Dim strLVmailbody As String = ""
        Dim strLVmailid As String = ""
        Dim strLVsubject As String = ""
        Dim strLVattachments As String = ""

        Try

            DtTblMessageDetails = objCVDataAccessClass.cfGetBirthdayMessageDetails()
            If Not IsNothing(DtTblMessageDetails) AndAlso DtTblMessageDetails.Rows.Count > 0 Then
                If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY")) Then
                    If Not IsNothing(DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY")) And DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY") <> "" Then
                        strLVmailbody = DtTblMessageDetails.Rows(0)("TXT_MESSAGE_BODY").ToString()
                    End If
                End If
                DtTblCustomerDetails = Nothing
                DtTblCustomerDetails = objCVDataAccessClass.cfGetCustomerDetails()
                If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                    For Each drLVCustomerDetails As DataRow In DtTblCustomerDetails.Rows
                        If Not IsDBNull(drLVCustomerDetails("DAT_BIRTH_DT")) Then
                            If CDate(drLVCustomerDetails("DAT_BIRTH_DT").ToString()).Day.ToString() & "/" & CDate(drLVCustomerDetails("DAT_BIRTH_DT").ToString()).Month.ToString() = System.DateTime.Now.Day.ToString() & "/" & System.DateTime.Now.Month.ToString() Then
                                If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_IS_MAIL")) Then
                                    If DtTblMessageDetails.Rows(0)("TXT_IS_MAIL").ToString() = "Y" Then
                                        If Not IsDBNull(drLVCustomerDetails("TXT_EMAIL")) Then
                                            strLVmailid = drLVCustomerDetails("TXT_EMAIL").ToString().ToLower()
                                            If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_SUBJECT")) Then
                                                strLVsubject = DtTblMessageDetails.Rows(0)("TXT_SUBJECT").ToString()
                                            End If
                                            If Not IsDBNull(DtTblMessageDetails.Rows(0)("TXT_ATTACHMENTDOC")) Then
                                                strLVattachments = DtTblMessageDetails.Rows(0)("TXT_ATTACHMENTDOC").ToString()
                                            End If
                                            ' One SendMailFunc call per matching customer, each
                                            ' logging its own outcome; the returned status is the
                                            ' last one.
                                            strLVstatus = SendMailFunc(strLVmailid, GenServiceParam.SystemMailSender, strLVsubject, strLVmailbody, strLVattachments, "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            strLVstatus = "ERROR:" & ex.Message
        End Try
        Return strLVstatus
    End Function
    ''' <summary>
    ''' Function to send custom mail to customers
    ''' </summary>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceCustomMail() As String
        ' Sends each custom message row with TXT_IS_MAIL set to Y to every customer address from
        ' cfGetAllCustomerDetails, once enough days have passed since DAT_MESSAGE_LAST_SENT_TIME
        ' for its delivery mode. Each message row is then reported through cfUpdateCustomMessage.
        ' Modes D, M and Y need at least 1, 30 and 365 days; any other mode sends nothing.
        Dim strLVstatus As String = ""
        Dim DtTblMessageDetails As DataTable = New DataTable()
        Dim strLVmaillastsenttime As String = ""
        Dim strLVservicerundate As String = ""
        Dim strLVmailbody As String = ""
        Dim strLVsubject As String = ""
        Dim strLVattachments As String = ""
        Dim strLVdeliverymode As String = ""
        Dim DtTblCustomerDetails As DataTable = New DataTable()
        Dim drLVMessageDetails As DataRow
        Dim drLVCustomerDetails As DataRow
        Dim drLVCustomerDetailsNew As DataRow
        Try
            ' The culture is set again here because this method parses dd/MM/yyyy strings with
            ' CDate. This way the parse does not depend on which thread the constructor ran on.
            Threading.Thread.CurrentThread.CurrentCulture = Fmt
            Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            DtTblMessageDetails = objCVDataAccessClass.cfGetCustomMessageDetails()
            ' The full customer list is read once and reused for every message row.
            DtTblCustomerDetails = objCVDataAccessClass.cfGetAllCustomerDetails()
            If Not IsNothing(DtTblMessageDetails) AndAlso DtTblMessageDetails.Rows.Count > 0 Then
                For Each drLVMessageDetails In DtTblMessageDetails.Rows
                    If Not IsDBNull(drLVMessageDetails("TXT_IS_MAIL").ToString()) Then
                        If drLVMessageDetails("TXT_IS_MAIL").ToString() <> "" Then
                            If drLVMessageDetails("TXT_IS_MAIL").ToString() = "Y" Then
                                If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE")) Then
                                    If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE")) AndAlso drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE") <> "" Then
                                        strLVdeliverymode = drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE").ToString()

                                        ' The mode is trimmed before matching, so "D " still
                                        ' selects the daily case.
                                        Select Case drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE").ToString().Trim()
                                            Case "D"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        ' Today is turned into dd/MM/yyyy text and back with
                                                        ' CDate, which drops the time of day, so the count
                                                        ' measures from the stored last-sent time to
                                                        ' midnight today.
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        ' DateDiff's Long result is turned into text and
                                                        ' compared with 1; VB converts the text back to a
                                                        ' number for the comparison. For example, a last
                                                        ' send three days ago gives 3, so daily messages go
                                                        ' out, while zero days holds them back.
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 1 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVmailbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_ATTACHMENTDOC")) Then
                                                                strLVattachments = drLVMessageDetails("TXT_ATTACHMENTDOC").ToString()
                                                            End If
                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetailsNew In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetailsNew("txt_email")) Then
                                                                        If drLVCustomerDetailsNew("txt_email").ToString() <> "" Then
                                                                            ' Each customer is mailed separately through
                                                                            ' SendMailFunc, so every address gets its own log
                                                                            ' row, and only the last status is kept.
                                                                            strLVstatus = SendMailFunc(drLVCustomerDetailsNew("txt_email").ToString(), GenServiceParam.SystemMailSender, strLVsubject, strLVmailbody, strLVattachments, "")
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case "M"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        ' Monthly mode waits a fixed 30 days whatever the
                                                        ' calendar month's length: a last send 29 days ago
                                                        ' holds the message, and 30 days ago sends it.
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 30 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVmailbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_ATTACHMENTDOC")) Then
                                                                strLVattachments = drLVMessageDetails("TXT_ATTACHMENTDOC").ToString()
                                                            End If

                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetails In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetails("txt_email")) Then
                                                                        If drLVCustomerDetails("txt_email").ToString() <> "" Then
                                                                            strLVstatus = SendMailFunc(drLVCustomerDetails("txt_email").ToString(), GenServiceParam.SystemMailSender, strLVsubject, strLVmailbody, strLVattachments, "")
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case "Y"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        ' Yearly mode uses a fixed 365 days, so in a span
                                                        ' that includes a leap day the message goes out one
                                                        ' calendar day earlier than the anniversary.
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 365 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVmailbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_ATTACHMENTDOC")) Then
                                                                strLVattachments = drLVMessageDetails("TXT_ATTACHMENTDOC").ToString()
                                                            End If

                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetailsNew In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetailsNew("txt_email")) Then
                                                                        If drLVCustomerDetailsNew("txt_email").ToString() <> "" Then
                                                                            strLVstatus = SendMailFunc(drLVCustomerDetailsNew("txt_email").ToString(), GenServiceParam.SystemMailSender, strLVsubject, strLVmailbody, strLVattachments, "")
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                        End Select

                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Runs once for every message row, whether or not anything was sent, passing
                    ' the last-sent time read from the row rather than the current time.
                    objCVDataAccessClass.cfUpdateCustomMessage(strLVmaillastsenttime, strLVsubject, strLVmailbody, strLVdeliverymode, "")
                Next
            End If
        Catch ex As Exception
            strLVstatus = "ERROR:" & ex.Message
        End Try
        Return strLVstatus
    End Function
    ''' <summary>
    ''' Function to send custom SMS to customers
    ''' </summary>
    ''' <returns>Functions returns Status as string</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceCustomSMS() As String
        ' SMS counterpart of SendServiceCustomMail, gated by TXT_IS_SMS. It sends TXT_MESSAGE_BODY
        ' through SendSMS to each customer's txt_mobile, using the same 1, 30 and 365 day
        ' thresholds. The subject is read only to pass it to cfUpdateCustomMessage. Unlike the
        ' mail version, it does not reset the thread culture, so its CDate parsing relies on the
        ' culture the constructor set on the calling thread.
        Dim strLVstatus As String = ""
        Dim DtTblMessageDetails As DataTable = New DataTable()
        Dim strLVmaillastsenttime As String = ""
        Dim strLVservicerundate As String = ""
        Dim strLVsmsbody As String = ""
        Dim strLVmobilenum As String = ""
        Dim strLVsmssubject As String = ""
        Dim strLVdeliverymode As String = ""
        Dim DtTblCustomerDetails As DataTable = New DataTable()
        Dim drLVMessageDetails As DataRow
        Dim drLVCustomerDetails As DataRow
        Dim drLVCustomerDetailsNew As DataRow
        Try
            DtTblMessageDetails = objCVDataAccessClass.cfGetCustomMessageDetails()
            DtTblCustomerDetails = objCVDataAccessClass.cfGetAllCustomerDetails()
            If Not IsNothing(DtTblMessageDetails) AndAlso DtTblMessageDetails.Rows.Count > 0 Then
                For Each drLVMessageDetails In DtTblMessageDetails.Rows
                    If Not IsDBNull(drLVMessageDetails("TXT_IS_SMS").ToString()) Then
                        If drLVMessageDetails("TXT_IS_SMS").ToString() <> "" Then
                            If drLVMessageDetails("TXT_IS_SMS").ToString() = "Y" Then
                                If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE")) Then
                                    If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE")) AndAlso drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE") <> "" Then
                                        strLVdeliverymode = drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE").ToString()
                                        Select Case drLVMessageDetails("TXT_MESSAGE_DELIVERY_MODE").ToString().Trim()
                                            Case "D"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        ' Same numeric comparison of the DateDiff text as in
                                                        ' the mail version: two days since the last send
                                                        ' gives "2", which passes the daily threshold of 1.
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 1 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVsmsbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsmssubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If
                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetailsNew In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetailsNew("txt_mobile")) Then
                                                                        If drLVCustomerDetailsNew("txt_mobile").ToString() <> "" Then
                                                                            ' One HTTP request per customer. SendSMS logs each
                                                                            ' one, and only the last status is returned.
                                                                            strLVstatus = SendSMS(drLVCustomerDetailsNew("txt_mobile").ToString(), strLVsmsbody)
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case "M"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 30 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVsmsbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsmssubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If
                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetailsNew In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetailsNew("txt_mobile")) Then
                                                                        If drLVCustomerDetailsNew("txt_mobile").ToString() <> "" Then
                                                                            strLVstatus = SendSMS(drLVCustomerDetailsNew("txt_mobile").ToString(), strLVsmsbody)
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case "Y"
                                                If Not IsDBNull(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                    If Not IsNothing(drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME")) Then
                                                        strLVmaillastsenttime = drLVMessageDetails("DAT_MESSAGE_LAST_SENT_TIME").ToString()
                                                        strLVservicerundate = Format(System.DateTime.Now, "dd/MM/yyyy")
                                                        If DateDiff(DateInterval.Day, CDate(strLVmaillastsenttime), CDate(strLVservicerundate)).ToString() >= 365 Then
                                                            If Not IsDBNull(drLVMessageDetails("TXT_MESSAGE_BODY")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_MESSAGE_BODY")) AndAlso drLVMessageDetails("TXT_MESSAGE_BODY") <> "" Then
                                                                    strLVsmsbody = drLVMessageDetails("TXT_MESSAGE_BODY").ToString()
                                                                End If
                                                            End If
                                                            If Not IsDBNull(drLVMessageDetails("TXT_SUBJECT")) Then
                                                                If Not IsNothing(drLVMessageDetails("TXT_SUBJECT")) AndAlso drLVMessageDetails("TXT_SUBJECT") <> "" Then
                                                                    strLVsmssubject = drLVMessageDetails("TXT_SUBJECT").ToString()
                                                                End If
                                                            End If

                                                            If Not IsNothing(DtTblCustomerDetails) AndAlso DtTblCustomerDetails.Rows.Count > 0 Then
                                                                For Each drLVCustomerDetailsNew In DtTblCustomerDetails.Rows
                                                                    If Not IsDBNull(drLVCustomerDetailsNew("txt_mobile")) Then
                                                                        If drLVCustomerDetailsNew("txt_mobile").ToString() <> "" Then
                                                                            strLVstatus = SendSMS(drLVCustomerDetailsNew("txt_mobile").ToString(), strLVsmsbody)
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                        End Select

                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Called once per message row, as in the mail version, with the SMS subject
                    ' and body.
                    objCVDataAccessClass.cfUpdateCustomMessage(strLVmaillastsenttime, strLVsmssubject, strLVsmsbody, strLVdeliverymode, "")
                Next
            End If
        Catch ex As Exception
            strLVstatus = "ERROR:" & ex.Message
        End Try
        Return strLVstatus
    End Function

    ''' <summary>
    ''' Function to send failure SMS to designated user
    ''' </summary>
    ''' <returns>Functions returns Status as string after failure sms is sent</returns>
    ''' <remarks></remarks>
    Friend Function SendServiceSMS() As String
        ' Retries the SMS rows that cfGetMessageDeliveryFailureDetails returns for type S by
        ' re-sending the stored body to the stored number. The row is then passed, by number and
        ' DT_TIME, to the update call on success or to the delete call otherwise. As in
        ' SendServiceMail, the return value is empty unless an exception escapes.
        Dim DtTblSMSDelFailureDetails As DataTable = New DataTable()
        Dim strLVreceipient As String = ""
        Dim strLVsmsbody As String = ""
        Dim strLVTime As String = ""
        Dim strLVstatus As String = ""
        Dim strLVErrorMsg As String = ""

        Try
            DtTblSMSDelFailureDetails = objCVDataAccessClass.cfGetMessageDeliveryFailureDetails("S")
            If Not IsNothing(DtTblSMSDelFailureDetails) AndAlso DtTblSMSDelFailureDetails.Rows.Count > 0 Then
                For Each drLVMailDelFailureDetails As DataRow In DtTblSMSDelFailureDetails.Rows
                    strLVreceipient = "" : strLVsmsbody = "" : strLVTime = ""
                    If Not IsDBNull(drLVMailDelFailureDetails("TXT_MESSAGE_TO")) Then
                        If Not IsNothing(drLVMailDelFailureDetails("TXT_MESSAGE_TO")) AndAlso drLVMailDelFailureDetails("TXT_MESSAGE_TO") <> "" Then
                            strLVreceipient = drLVMailDelFailureDetails("TXT_MESSAGE_TO").ToString()
                        End If
                        If strLVreceipient <> "" Then
                            If Not IsDBNull(drLVMailDelFailureDetails("TXT_MESSAGE_BODY")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("TXT_MESSAGE_BODY")) AndAlso drLVMailDelFailureDetails("TXT_MESSAGE_BODY") <> "" Then
                                    strLVsmsbody = drLVMailDelFailureDetails("TXT_MESSAGE_BODY").ToString()
                                End If
                            End If
                            If Not IsDBNull(drLVMailDelFailureDetails("DT_TIME")) Then
                                If Not IsNothing(drLVMailDelFailureDetails("DT_TIME")) Then
                                    strLVTime = drLVMailDelFailureDetails("DT_TIME").ToString()
                                End If
                            End If
                            ' The number and body are trimmed before re-sending, and SendSMS logs
                            ' this attempt as a new row.
                            strLVErrorMsg = SendSMS(strLVreceipient.Trim().ToString(), strLVsmsbody.Trim().ToString())
                            ' Relies on SendSMS's exact returned wording, including the final
                            ' period.
                            If strLVErrorMsg = "Message sent successfully." Then
                                objCVDataAccessClass.cfUpdateServiceFailureSMS(strLVreceipient, strLVTime, "")
                            Else
                                objCVDataAccessClass.cfDeleteServiceFailureSMS(strLVreceipient, strLVTime, "")
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            strLVstatus = "ERROR:" & ex.Message
        End Try
        Return strLVstatus
    End Function
    ''' <summary>
    ''' Method that sends an mail to the the authority defined to approve the mail request as mail access authority will escalate.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub EscalateApprovalAuthority()
        ' Processes pending requests in batches, running for each request the workflow named by
        ' its escalation rule. When the workflow reports target groups and today is one of the
        ' configured mail days after the last escalation, adjusted past office holidays, the
        ' request is queued for those groups. At the end of each batch, SendEscalationMail mails
        ' every queued group and records the escalation, which becomes the base date for the next
        ' run. Errors are swallowed, per request inside a batch and for the whole run at the outer
        ' level.
        Dim intLVClusterSize As Integer
        Dim intLVGrpCount As Integer

        Dim strLVGroupName As String
        Dim alGroup As ArrayList
        Dim strQry As String
        Dim strEscalationMailSender As String
        Dim strEsEffectiveDate As String
        Dim arrRoles As ArrayList
        Dim strLVDateofEffect As String
        Dim strTransRemarks As String
        Dim strProposalNo As String
        Dim strOffCode As String
        Dim iLocalCounter As Integer
        Dim myWorkFlowRunTimeObj As WorkflowRuntime
        Dim myWorkFlowService As ManualWorkflowSchedulerService
        Dim ReqId As Decimal
        Dim strWorkflow As String
        Dim strDiffrence As String
        Dim strMailDay As String
        Dim objAssem As System.Reflection.Assembly
        Dim MyWFType As Type
        Dim maxEscalationDate As String
        Try
            Dim boolLVDoProcess As Boolean
            Dim objLVDObject As DataObjectClass = New DataObjectClass()
            Dim DtTblEmailFormBody As DataTable = New DataTable()
            Dim DtTblGroup As DataTable = New DataTable()
            Dim LVRequestIDIndex As Decimal = 0
            Dim LVRequestIDLimit As Decimal = 0
            Dim DtTblLVRequestID As DataTable = New DataTable()
            Dim DtTblOrginalData As DataTable = New DataTable()

            ' The sender address is lower-cased and trimmed once and used for every escalation
            ' mail.
            strEscalationMailSender = GenServiceParam.EscalationMailSender.ToString().ToLower().Trim()
            ' ClusterSize is the batch width in request IDs. If it cannot be converted,
            ' intLVClusterSize stays 0, which switches to one query covering every pending
            ' request.
            Try
                intLVClusterSize = GenServiceParam.ClusterSize.ToString().ToLower().Trim()
            Catch ex As Exception
            End Try
            ' Inside a web request, the runtime and scheduler come from application state; outside
            ' one, this instance creates and keeps its own pair on first use.
            If Not IsNothing(System.Web.HttpContext.Current) Then
                myWorkFlowRunTimeObj = CType(System.Web.HttpContext.Current.Application("WorkFlowRunTimeObject"), WorkflowRuntime)
                myWorkFlowService = CType(System.Web.HttpContext.Current.Application("WorkFlowService"), ManualWorkflowSchedulerService)
            Else
                If IsNothing(WorkFlowRunTimeObject) Then WorkFlowRunTimeObject = New WorkflowRuntime()
                If IsNothing(WorkFlowService) Then WorkFlowService = New ManualWorkflowSchedulerService()
                myWorkFlowRunTimeObj = CType(WorkFlowRunTimeObject, WorkflowRuntime)
                myWorkFlowService = CType(WorkFlowService, ManualWorkflowSchedulerService)
            End If
            '**OUTLOOK EMAIL **
            DtTblGroup.Columns.Add("GROUPNAME")
            DtTblGroup.Columns.Add("REQUESTID")
            DtTblGroup.Columns.Add("TRANSNO")
            DtTblGroup.Columns.Add("TRANSDATE")
            DtTblGroup.Columns.Add("REMARKS")
            DtTblGroup.Columns.Add("CHILDGROUP")
            DtTblGroup.Columns.Add("ESCALATEDATE")

            ' Latest escalation date per request from earlier runs. SendEscalationMail inserts
            ' into this same table, so each escalation moves the base date forward for the next
            ' run.
            strQry = "select max(DAT_ESCALATE_DATE) as MAXDATE,max(DAT_INSERT_DATE) AS REQUESTDATE,REQUESTID from ins.WORKFLOW_ESCALATION_DTLS group by REQUESTID,DAT_INSERT_DATE order by REQUESTID"
            DtTblOrginalData = objLVDObject.getSQLDataTable(strQry)
            ' Holiday list per office as dd/MM/yyyy text, used to push mail days that land on a
            ' holiday.
            strQry = "select OFFICE_CODE,to_char(HOLIDAY,'DD/MM/YYYY') as HOLIDAY from CNFGTR_HOLIDAY_MSTR"
            DtTblEmailFormBody = objLVDObject.getSQLDataTable(strQry)
            ' Highest pending request ID that has an escalation rule; the batch loop stops once
            ' its index reaches it. With no such request, MAX returns NULL, CDec fails and the
            ' outer Catch ends the run.
            strQry = "SELECT MAX(REQUESTID) FROM cnfgtr_request a,confsys.cnfgtr_grp_mstr b,confsys.workflow_escalation_rules c WHERE (a.grpid = b.grpname) AND b.grpname = c.txt_group_name AND b.num_multiple_parent = 1 AND a.request_status = 'I'"
            DtTblLVRequestID = objLVDObject.getSQLDataTable(strQry)
            LVRequestIDLimit = CDec(DtTblLVRequestID.Rows(0)(0))
            ' Each pass queries a range of request IDs, processes it, mails the queued groups and
            ' moves the index, until the index reaches the limit.
            While True


                Dim DtlvTblSeqUpdateData As DataTable = New DataTable()
                Dim dvSeqDetails As DataView = New DataView()
                alGroup = New ArrayList()
                intLVGrpCount = intLVGrpCount + 1
                ' The queue table is emptied on each pass, and alGroup is renewed above, so each
                ' batch mails only its own requests.
                DtTblGroup.Rows.Clear()

                ' The first pass takes only the lowest pending request ID, through rownum=1 on the
                ' ordered subquery. Later passes take IDs above the index and no higher than the
                ' index plus the cluster size. For example, with cluster size 50 and a first pass
                ' returning ID 101, the next window is 102 to 151.
                If intLVGrpCount = 1 Then
                    strQry = "select * from (select a.GRPID as GRPID," & _
                            "a.REQUESTID as TRANS_NO," & _
                            "to_char(a.TRANS_DATE,'DD/MM/YYYY') as TRANS_DATE," & _
                            "c.TXT_WORKFLOW_NAME as WORKFLOW," & _
                            "to_char(sysdate,'DD/MM/YYYY') as ESCDATE," & _
                            "c.TXT_MAIL_DAY as DAYWEEK," & _
                            "c.NUM_DAY_BEFORE_ESCALATION AS DAYESCALATE," & _
                            "a.REMARKS as REMARKS," & _
                            "a.TRANS_NO as PROPOSALNO," & _
                            "a.OFFICE_CODE,a.FROMUSER,a.GENERATE_DATE,a.ASSIGNID,a.REQUEST_STATUS,a.PRODUCT_NAME,a.CUSTOMER_NAME,a.CUSTOMER_ID,a.MODULEINDX,a.TXT_INTERMEDIARY_CD,a.TXT_INTERMEDIARY_NAME,a.TXT_DEAL_ID,a.NUM_INSERT_TRANS_ID,a.DAT_INSERT_DATE " & _
                            "from CNFGTR_REQUEST a,confsys.CNFGTR_GRP_MSTR b,confsys.WORKFLOW_ESCALATION_RULES c " & _
                            "where(a.GRPID = b.GRPNAME) and b.GRPNAME=c.TXT_GROUP_NAME and b.NUM_MULTIPLE_PARENT=1 AND a.REQUEST_STATUS='I' order by a.REQUESTID) where rownum=1"
                Else
                    strQry = "select a.GRPID as GRPID," & _
                    "a.REQUESTID as TRANS_NO," & _
                    "to_char(a.TRANS_DATE,'DD/MM/YYYY') as TRANS_DATE," & _
                    "c.TXT_WORKFLOW_NAME as WORKFLOW," & _
                    "to_char(sysdate,'DD/MM/YYYY') as ESCDATE," & _
                    "c.TXT_MAIL_DAY as DAYWEEK," & _
                    "c.NUM_DAY_BEFORE_ESCALATION AS DAYESCALATE," & _
                    "a.REMARKS as REMARKS," & _
                    "a.TRANS_NO as PROPOSALNO," & _
                    "a.OFFICE_CODE,a.FROMUSER,a.GENERATE_DATE,a.ASSIGNID,a.REQUEST_STATUS,a.PRODUCT_NAME,a.CUSTOMER_NAME,a.CUSTOMER_ID,a.MODULEINDX,a.TXT_INTERMEDIARY_CD,a.TXT_INTERMEDIARY_NAME,a.TXT_DEAL_ID,a.NUM_INSERT_TRANS_ID,a.DAT_INSERT_DATE " & _
                    "from CNFGTR_REQUEST a,confsys.CNFGTR_GRP_MSTR b,confsys.WORKFLOW_ESCALATION_RULES c " & _
                    "where(a.GRPID = b.GRPNAME) and b.GRPNAME=c.TXT_GROUP_NAME and b.NUM_MULTIPLE_PARENT=1 AND a.REQUEST_STATUS='I' AND a.requestid > '" + LVRequestIDIndex.ToString() + "' and a.requestid <= '" + (LVRequestIDIndex + intLVClusterSize).ToString() + "' order by a.REQUESTID"

                End If
                ' With cluster size 0, this query replaces whichever one was built above and
                ' covers every pending ID up to the limit. The last row returned then carries the
                ' limit, so the whole set is processed in a single pass.
                If (intLVClusterSize = 0) Then


                    strQry = "select a.GRPID as GRPID," & _
                          "a.REQUESTID as TRANS_NO," & _
                          "to_char(a.TRANS_DATE,'DD/MM/YYYY') as TRANS_DATE," & _
                          "c.TXT_WORKFLOW_NAME as WORKFLOW," & _
                          "to_char(sysdate,'DD/MM/YYYY') as ESCDATE," & _
                          "c.TXT_MAIL_DAY as DAYWEEK," & _
                          "c.NUM_DAY_BEFORE_ESCALATION AS DAYESCALATE," & _
                          "a.REMARKS as REMARKS," & _
                          "a.TRANS_NO as PROPOSALNO," & _
                          "a.OFFICE_CODE,a.FROMUSER,a.GENERATE_DATE,a.ASSIGNID,a.REQUEST_STATUS,a.PRODUCT_NAME,a.CUSTOMER_NAME,a.CUSTOMER_ID,a.MODULEINDX,a.TXT_INTERMEDIARY_CD,a.TXT_INTERMEDIARY_NAME,a.TXT_DEAL_ID,a.NUM_INSERT_TRANS_ID,a.DAT_INSERT_DATE " & _
                               "from CNFGTR_REQUEST a,confsys.CNFGTR_GRP_MSTR b,confsys.WORKFLOW_ESCALATION_RULES c " & _
                               "where(a.GRPID = b.GRPNAME) and b.GRPNAME=c.TXT_GROUP_NAME and b.NUM_MULTIPLE_PARENT=1 AND a.REQUEST_STATUS='I' AND a.requestid <= '" + LVRequestIDLimit.ToString() + "'order by a.REQUESTID"
                End If

                DtlvTblSeqUpdateData = objLVDObject.getSQLDataTable(strQry)
                If DtlvTblSeqUpdateData.Rows.Count > 0 Then

                    ' The index moves to the last ID returned, so the next window starts after it.
                    LVRequestIDIndex = CDec(DtlvTblSeqUpdateData.Rows(DtlvTblSeqUpdateData.Rows.Count - 1)("TRANS_NO"))
                    For intInnerLoop As Integer = 0 To DtlvTblSeqUpdateData.Rows.Count - 1
                        ' Each request is wrapped on its own, so a failure in one workflow or date
                        ' parse skips only that request.
                        Try
                            '  Changes Implemeted to add escalation logic of multiple groups
                            strLVGroupName = DtlvTblSeqUpdateData.Rows(intInnerLoop)("GRPID").ToString()
                            ReqId = CDec(DtlvTblSeqUpdateData.Rows(intInnerLoop)("TRANS_NO").ToString())
                            strWorkflow = DtlvTblSeqUpdateData.Rows(intInnerLoop)("WORKFLOW").ToString()
                            strEsEffectiveDate = DtlvTblSeqUpdateData.Rows(intInnerLoop)("ESCDATE").ToString()
                            strLVDateofEffect = DtlvTblSeqUpdateData.Rows(intInnerLoop)("TRANS_DATE").ToString()
                            strDiffrence = DtlvTblSeqUpdateData.Rows(intInnerLoop)("DAYESCALATE").ToString()
                            strMailDay = DtlvTblSeqUpdateData.Rows(intInnerLoop)("DAYWEEK").ToString()
                            strTransRemarks = DtlvTblSeqUpdateData.Rows(intInnerLoop)("REMARKS").ToString()
                            strProposalNo = DtlvTblSeqUpdateData.Rows(intInnerLoop)("PROPOSALNO").ToString()
                            strOffCode = DtlvTblSeqUpdateData.Rows(intInnerLoop)("OFFICE_CODE").ToString()
                            boolLVDoProcess = False

                            ' Requests whose rule names no workflow are skipped.
                            If strWorkflow.Trim() <> "" Then
                                '****Code for CheckAuthorityModule
                                objAssem = System.Reflection.Assembly.Load("WorkFlowForApprovalMechanism")
                                MyWFType = objAssem.GetType("WorkFlowForApprovalMechanism." + strWorkflow)

                                ' The workflow receives its inputs through one clsGetDataFromWeb
                                ' object under the key getclsGetDataFromWeb; getGroupArray on that
                                ' same object is read once the run returns.
                                Dim myParamHashTable As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
                                myWFParms = New WorkFlowForApprovalMechanism.clsGetDataFromWeb()
                                myWFParms.getValue = strLVGroupName
                                myWFParms.Escalate_Date = strEsEffectiveDate
                                myWFParms.Escalate_DayBeforeEscalation = strDiffrence
                                myWFParms.Escalate_DayToSendMailBeforeEscalation = strMailDay
                                myWFParms.Escalate_RequestID = ReqId.ToString()
                                myWFParms.Escalate_RequestIDGenDate = strLVDateofEffect
                                ' The connection text comes from application state inside a web
                                ' request and from DataObjectClass.ConnectionString otherwise.
                                myWFParms.getConObject = If(IsNothing(System.Web.HttpContext.Current), DataObjectClass.ConnectionString, System.Web.HttpContext.Current.Application("con").ToString())
                                myParamHashTable.Add("getclsGetDataFromWeb", myWFParms)

                                ' start workflow  
                                Dim myWorkflow0 As WorkflowInstance = myWorkFlowRunTimeObj.CreateWorkflow(MyWFType, myParamHashTable)

                                ' start workflow without data
                                myWorkflow0.Start()
                                ' Run all workflows in called list 
                                myWorkFlowService.RunWorkflow(myWorkflow0.InstanceId)


                                ' ManualWorkflowSchedulerService.RunWorkflow executes the started
                                ' instance on this thread, so by this point the workflow has
                                ' finished with myWFParms. Nothing here means there are no groups
                                ' to escalate to.
                                If myWFParms.getGroupArray IsNot Nothing Then
                                    ' DAYWEEK holds comma-separated day offsets from the base
                                    ' date; "2,5", for example, means mails two and five days
                                    ' after the last escalation.
                                    Dim WFDateArr As String() = strMailDay.Split(CType(",", Char))
                                    Dim dvMaxEscalatedDate As DataView = New DataView()
                                    dvMaxEscalatedDate = DtTblOrginalData.DefaultView
                                    ' The base date is the latest earlier escalation for this
                                    ' request, or the transaction date if the request has never
                                    ' been escalated.
                                    dvMaxEscalatedDate.RowFilter = "REQUESTID='" + ReqId.ToString() + "'"
                                    If dvMaxEscalatedDate.Count > 0 Then
                                        maxEscalationDate = dvMaxEscalatedDate(0)("MAXDATE").ToString()
                                    Else
                                        maxEscalationDate = strLVDateofEffect
                                    End If
                                    ' Holiday adjustment: if base plus offset falls exactly on a
                                    ' holiday of the request's office that is not after today, the
                                    ' offset grows by one. For example, base day 10 with offset 3
                                    ' gives day 13; if day 13 is a past holiday the offset becomes
                                    ' 4, and if day 14 is a holiday listed later it becomes 5. The
                                    ' order of the holiday rows therefore matters for runs of
                                    ' consecutive holidays.
                                    For iLocalCounter = 0 To WFDateArr.Length - 1
                                        Dim dvLeaveDetails As DataView = New DataView()
                                        dvLeaveDetails = DtTblEmailFormBody.DefaultView

                                        dvLeaveDetails.RowFilter = "OFFICE_CODE='" + strOffCode + "'"

                                        If dvLeaveDetails.Count > 0 Then

                                            For IntLoop1 As Integer = 0 To dvLeaveDetails.Count - 1
                                                ' Three comparisons are made: the holiday is on or
                                                ' before today, the holiday is on or after base plus
                                                ' offset, and base plus offset equals the holiday.
                                                ' Every date passes through dclass.FormatString and
                                                ' is then parsed exactly as dd/MM/yyyy.
                                                If DateTime.Compare(DateTime.ParseExact(dclass.FormatString(strEsEffectiveDate, "dd/MM/yyyy"), "dd/MM/yyyy", Fmt), DateTime.ParseExact(dclass.FormatString(dvLeaveDetails(IntLoop1)("HOLIDAY").ToString(), "dd/MM/yyyy"), "dd/MM/yyyy", Fmt)) >= 0 Then
                                                    If DateTime.Compare(DateTime.ParseExact(dclass.FormatString(dvLeaveDetails(IntLoop1)("HOLIDAY").ToString(), "dd/MM/yyyy"), "dd/MM/yyyy", Fmt), DateTime.ParseExact(dclass.FormatString(maxEscalationDate, "dd/MM/yyyy"), "dd/MM/yyyy", Fmt).AddDays(CInt(WFDateArr(iLocalCounter)))) >= 0 Then

                                                        If DateTime.Compare(DateTime.ParseExact(dclass.FormatString(maxEscalationDate, "dd/MM/yyyy"), "dd/MM/yyyy", Fmt).AddDays(CInt(WFDateArr(iLocalCounter))), DateTime.ParseExact(dclass.FormatString(dvLeaveDetails(IntLoop1)("HOLIDAY").ToString(), "dd/MM/yyyy"), "dd/MM/yyyy", Fmt)) = 0 Then
                                                            If Not boolLVDoProcess Then
                                                                WFDateArr(iLocalCounter) = CInt(WFDateArr(iLocalCounter)) + 1
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next      'dvLeave
                                        End If       'dvLeave
                                    Next iLocalCounter

                                    ' The request escalates today only if today equals the base
                                    ' plus one of the adjusted offsets; with offsets 2 and 5 and
                                    ' base day 10, only days 12 and 15 qualify.
                                    For iLocalCounter = 0 To WFDateArr.Length - 1
                                        If DateTime.Compare(DateTime.ParseExact(dclass.FormatString(strEsEffectiveDate, "dd/MM/yyyy"), "dd/MM/yyyy", Fmt), DateTime.ParseExact(dclass.FormatString(maxEscalationDate, "dd/MM/yyyy"), "dd/MM/yyyy", Fmt).AddDays(CInt(WFDateArr(iLocalCounter)))) = 0 Then
                                            If Not boolLVDoProcess Then
                                                boolLVDoProcess = True

                                            End If
                                        End If
                                    Next iLocalCounter
                                    If boolLVDoProcess Then
                                        ' Each returned group is recorded once in alGroup for
                                        ' mailing. One queue row per group carries the request's
                                        ' details, with the request's own group as CHILDGROUP.
                                        arrRoles = myWFParms.getGroupArray
                                        For i As Integer = 0 To arrRoles.Count - 1
                                            If Not alGroup.Contains(arrRoles(i).ToString()) Then
                                                alGroup.Add(arrRoles(i).ToString())
                                            End If
                                            Dim NewRow As DataRow
                                            NewRow = DtTblGroup.NewRow()
                                            DtTblGroup.Rows.Add(NewRow)
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("GROUPNAME") = arrRoles(i).ToString()
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("REQUESTID") = ReqId.ToString()
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("TRANSNO") = strProposalNo
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("TRANSDATE") = strLVDateofEffect
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("REMARKS") = strTransRemarks
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("CHILDGROUP") = strLVGroupName
                                            DtTblGroup.Rows(DtTblGroup.Rows.Count - 1)("ESCALATEDATE") = strEsEffectiveDate

                                        Next i

                                    End If


                                End If
                            End If

                        Catch ex As Exception

                        End Try

                    Next
                    ' Only batches that queued at least one row are mailed. Passing Nothing as the
                    ' dictionary means SendEscalationMail sends and records without reassigning
                    ' requests.
                    If DtTblGroup.Rows.Count > 0 Then

                        SendEscalationMail(DtTblGroup, alGroup, strEscalationMailSender, DtlvTblSeqUpdateData, Nothing)
                    End If


                Else
                    ' An empty window moves the index by the cluster size, so the scan continues
                    ' past gaps in request IDs.
                    LVRequestIDIndex = LVRequestIDIndex + intLVClusterSize
                End If
                ' The loop exits once the index reaches the highest pending ID found at the start;
                ' requests created after that wait for the next run.
                If LVRequestIDIndex >= LVRequestIDLimit Then
                    Exit While
                End If
            End While

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Property that stores the WorkflowRuntime used outside a web request; EscalateApprovalAuthority makes it when none is set
    ''' </summary>
    Private Property WorkFlowRunTimeObject() As Object
        Get
            ' The value is held per MessageUtility instance, so outside a web request each new
            ' instance builds its own runtime on its first escalation run.
            Return objCVWorkFlowRunTimeObject
        End Get
        Set(ByVal value As Object)
            objCVWorkFlowRunTimeObject = value
        End Set
    End Property
    ''' <summary>
    ''' Property that stores the Workflowservice used outside a web request; EscalateApprovalAuthority makes it when none is set
    ''' </summary>
    Private Property WorkFlowService() As Object
        Get
            ' Same per-instance lifetime as the runtime property.
            Return objCVWorkFlowService
        End Get
        Set(ByVal value As Object)
            objCVWorkFlowService = value
        End Set
    End Property

    ''' <summary>
    ''' Method that sends an approval mail to the the authority defined to approve the mail request.
    ''' </summary>
    ''' <param name="objLVMailDetailTable">DataTable fetched from CNFGTR_REQUEST_APPROVAL_QUEUE by WorkFlow objects</param>
    ''' <param name="arrLVGrpDetail">Arraylist containing defined approval group</param>
    ''' <param name="strLVEscalationMailSender">MailID defined as email sender in config.xml</param>
    ''' <remarks>Parameters are passed from class AdminService,method Escalation()</remarks>
    Private Sub SendEscalationMail(ByVal objLVMailDetailTable As DataTable, ByVal arrLVGrpDetail As ArrayList, ByVal strLVEscalationMailSender As String, ByVal objLVDTOrginalData As DataTable, Optional ByVal objEscalableDictionary As Dictionary(Of String, String) = Nothing)
        ' Works in two stages. When a dictionary is given, its request IDs (keys) are first set in
        ' CNFGTR_REQUEST to their target group (values). Then, for each group in arrLVGrpDetail,
        ' the method gathers the group's queued rows, looks up the members' addresses and records
        ' one escalation row per queued request. It builds an HTML summary as an attachment and
        ' mails every member, with a greeting that SendMailFuncWithAttachment personalises.
        Dim dvLVMailItemDetail As DataView = New DataView()
        Dim dtLVUserRecord As DataTable = New DataTable()
        Dim dObjLVDObject As DataObjectClass = New DataObjectClass()
        Dim dtLVmailId As DataTable = New DataTable()
        ' Address and user-name pairs handed to SendMailFuncWithAttachment through
        ' objCVMailIdNameDataTable; cleared for each group.
        dtLVmailId.Columns.Add("TXT_EMAIL")
        dtLVmailId.Columns.Add("USERNAME")
        Dim strLVChildGroup As String
        Dim strLVEsDate As String
        Dim strLVGroupId As String
        Dim strLVTransNo As String
        Dim strLVTransDate As String
        Dim strLVRemarks As String
        Dim strLVRequestId As String
        Dim strLVUserName As String
        Dim strLVQuery As String
        Dim iLocalCounter As Integer
        Dim intlocalmailid As Integer
        Dim alGrpArr As ArrayList
        Dim strLVMailIdCommaSep As String

        If Not IsNothing(objEscalableDictionary) Then

            Try

                If arrLVGrpDetail.Count > 0 Then
                    For localCnt As Integer = 0 To arrLVGrpDetail.Count - 1

                        alGrpArr = New ArrayList()
                        alGrpArr.Clear()

                        ' Collects, for the current group, every key whose dictionary value is
                        ' that group. For example, with 101→G2, 102→G2 and 103→G3, group G2 yields
                        ' 101 and 102, and the update below ends in REQUESTID IN ('101' , '102').
                        For esgc As Integer = 0 To objEscalableDictionary.Count - 1
                            If arrLVGrpDetail(localCnt).ToString() = objEscalableDictionary.Values(esgc).ToString() Then

                                ' Single quotes in keys and group names are doubled so they stay
                                ' inside the SQL string literals.
                                alGrpArr.Add(objEscalableDictionary.Keys(esgc).ToString().Replace("'", "''"))
                            End If

                        Next

                        strLVMailIdCommaSep = String.Join("' , '", CType(alGrpArr.ToArray(GetType(String)), String()))
                        strLVMailIdCommaSep = "'" & strLVMailIdCommaSep & "'"
                        ' GENERATE_DATE and DAT_MODIFY_DATE are set to now, formatted as 12-hour
                        ' dd/MM/yyyy text with AM/PM and read back by TO_DATE with a matching
                        ' mask.
                        strLVQuery = "UPDATE INS.CNFGTR_REQUEST SET GRPID = '" & arrLVGrpDetail(localCnt).ToString().Replace("'", "''") & "',GENERATE_DATE = TO_DATE('" & System.DateTime.Now.ToString("dd/MM/yyyy h:mm:ss tt") & "','DD/MM/YYYY HH:MI:SSPM'),DAT_MODIFY_DATE = TO_DATE('" & System.DateTime.Now.ToString("dd/MM/yyyy h:mm:ss tt") & "','DD/MM/YYYY HH:MI:SSPM') WHERE REQUESTID IN (" & strLVMailIdCommaSep & ") "
                        ' Each group's update commits on its own. An exception rolls back the
                        ' current update, and because the Catch sits outside the loop, the later
                        ' groups are not updated.
                        dObjLVDObject.BeginTransaction()
                        dObjLVDObject.ExecuteSQL(strLVQuery)
                        dObjLVDObject.CommitTransaction()

                    Next

                End If
            Catch ex As Exception
                dObjLVDObject.RollBackTransaction()
            End Try

        End If

        ' The mailing stage runs for every group, whether or not the reassignment stage ran or
        ' succeeded.
        For intLoop As Integer = 0 To arrLVGrpDetail.Count - 1
            Dim body1 As String = ""
            Dim body2 As String = ""
            Dim NewRow, NewRow1 As DataRow
            strLVMailIdCommaSep = ""
            strLVUserName = ""
            dtLVmailId.Rows.Clear()

            strLVGroupId = arrLVGrpDetail(intLoop).ToString()

            dvLVMailItemDetail = objLVMailDetailTable.DefaultView
            ' Selects the queue rows addressed to this group; they become the table rows and
            ' escalation records below.
            dvLVMailItemDetail.RowFilter = "GROUPNAME='" & strLVGroupId & "'"

            ' Member addresses for the group; rows missing either the address or the user name are
            ' ignored.
            dtLVUserRecord = objCVDataAccessClass.cfGetNotificationMailAddress(strLVGroupId)

            If dtLVUserRecord IsNot Nothing Then


                For Each dr As DataRow In dtLVUserRecord.Rows
                    If Not IsNothing(dr("TXT_EMAIL")) And Not IsDBNull(dr("TXT_EMAIL")) And Not IsNothing(dr("USERNAME")) And Not IsDBNull(dr("USERNAME")) Then
                        ' The first valid member starts the comma list and later ones are
                        ' appended, while each also gets its own row in dtLVmailId. For members
                        ' a@x and b@y, the list is "a@x,b@y".
                        If strLVMailIdCommaSep = "" Then
                            strLVMailIdCommaSep = dr("TXT_EMAIL").ToString()
                            strLVUserName = dr("USERNAME").ToString()

                            NewRow = dtLVmailId.NewRow()
                            dtLVmailId.Rows.Add(NewRow)
                            dtLVmailId.Rows(dtLVmailId.Rows.Count - 1)("TXT_EMAIL") = strLVMailIdCommaSep
                            dtLVmailId.Rows(dtLVmailId.Rows.Count - 1)("USERNAME") = strLVUserName

                        Else
                            strLVMailIdCommaSep = strLVMailIdCommaSep + "," + dr("TXT_EMAIL").ToString()
                            strLVUserName = strLVUserName + "," + dr("USERNAME").ToString()
                            NewRow1 = dtLVmailId.NewRow()
                            dtLVmailId.Rows.Add(NewRow1)
                            dtLVmailId.Rows(dtLVmailId.Rows.Count - 1)("TXT_EMAIL") = dr("TXT_EMAIL").ToString()
                            dtLVmailId.Rows(dtLVmailId.Rows.Count - 1)("USERNAME") = dr("USERNAME").ToString()
                        End If

                    End If
                Next

                ' A group with no usable address gets no mail and no escalation rows.
                If strLVMailIdCommaSep <> "" Then

                    body1 = ""

                    body1 = body1 + "</TD></TR>" & _
                            "<BR><BR>" & _
                            "<TR><TD valign=middle>Following proposal is pending for your approval.You are requested to take immediate note of it and do the needful.</TD></TR>" & _
                            "<BR><BR>"

                    body1 = body1 & "<TABLE width='100%' border=1 cellSpacing=1 cellPadding=1>"
                    body1 = body1 + "<TBODY>" + "<TR vAlign=baseline align=left>" + "<TD width='10%' vAlign=left><B><U>Request ID</B></U></TD>" + "<TD width='10%' vAlign=left><B><U>Transaction Number</B></U></TD>" + "<TD width='20%' vAlign=left><B><U>Transaction Date</B></U></TD>" + "<TD width='60%' vAlign=left><B><U>Remarks</B></U></TD>" + "</TR>"
                    For iLocalCounter = 0 To dvLVMailItemDetail.Count - 1
                        '' These fields will be added to escalation table
                        strLVRequestId = dvLVMailItemDetail(iLocalCounter)("REQUESTID").ToString()
                        strLVTransNo = dvLVMailItemDetail(iLocalCounter)("TRANSNO").ToString()
                        strLVTransDate = dvLVMailItemDetail(iLocalCounter)("TRANSDATE").ToString()
                        strLVRemarks = dvLVMailItemDetail(iLocalCounter)("REMARKS").ToString()
                        strLVChildGroup = dvLVMailItemDetail(iLocalCounter)("CHILDGROUP").ToString()
                        strLVEsDate = dvLVMailItemDetail(iLocalCounter)("ESCALATEDATE").ToString()
                        body1 = body1 + "<TR vAlign=baseline align=left>"
                        ' Every value is HTML-encoded before going into the table, so markup in
                        ' remarks cannot change the attachment's layout.
                        body1 = body1 + "<TD width='10%' vAlign=left>" + HttpUtility.HtmlEncode(strLVRequestId.Trim()) + "</TD>"
                        body1 = body1 + "<TD width='10%' vAlign=left>" + HttpUtility.HtmlEncode(strLVTransNo.Trim()) + "</TD>"
                        body1 = body1 + "<TD width='20%' vAlign=left>" + HttpUtility.HtmlEncode(strLVTransDate.Trim()) + "</TD>"
                        body1 = body1 + "<TD width='60%' vAlign=left>" + HttpUtility.HtmlEncode(strLVRemarks.Trim()) + vbLf + "</TD></TR>"

                        ' One escalation row per queued request and group.
                        ' EscalateApprovalAuthority reads the latest DAT_ESCALATE_DATE per request
                        ' from this table as the base for its next mail days.
                        strLVQuery = "insert into INS.WORKFLOW_ESCALATION_DTLS(REQUESTID,TXT_WORKFLOW_GUID,TXT_CHILD_GROUP,TXT_ESCALATE_GROUP,DAT_ESCALATE_DATE,DAT_INSERT_DATE) VALUES('" & strLVRequestId.Replace("'", "''") & "','" & strLVTransNo.Replace("'", "''") & "','" & strLVChildGroup.Replace("'", "''") & "','" & strLVGroupId.Replace("'", "''") & "','" & strLVEsDate.Replace("'", "''") & "','" & strLVTransDate.Replace("'", "''") & "')"

                        dObjLVDObject.BeginTransaction()
                        intlocalmailid = dObjLVDObject.ExecuteSQL(strLVQuery)
                        ' The insert is committed only when exactly one row was inserted;
                        ' otherwise it is rolled back.
                        If intlocalmailid = 1 Then
                            dObjLVDObject.CommitTransaction()
                        Else
                            dObjLVDObject.RollBackTransaction()
                        End If
                    Next

                    Dim enc As New ASCIIEncoding()
                    Dim arrLVPendingTasksAttachAttachmentNames As New ArrayList()
                    Dim arrLVPendingTasksAttachAttachments As New ArrayList()

                    '**OUTLOOK EMAIL **
                    Dim strLVHeader As String = "<!DOCTYPE HTML PUBLIC '-//W3C//DTD HTML 4.0 Transitional//EN'>"
                    strLVHeader = strLVHeader + "<HTML><META http-equiv=Content-Type content='text/html; charset=iso-8859-1'>" + "<BODY>" + "<DIV></DIV><TR><TD>"
                    ' The summary page becomes the attachment content named PendingForApproval;
                    ' SendMailFuncWithAttachment adds a _T sequence suffix and .htm when writing
                    ' it.
                    body2 = strLVHeader + body1 + "</TBODY></TABLE>"
                    body2 = body2 + "<BR><TR><TD></TD></TR>" + "<BR><BR>" + "Regards" + "<BR><BR>Approval Escalation Authority.</BODY></HTML>"
                    arrLVPendingTasksAttachAttachments.Add(body2)
                    arrLVPendingTasksAttachAttachmentNames.Add("PendingForApproval")


                    ' The ArrayLists are copied into String arrays because
                    ' SendMailFuncWithAttachment takes arrays; each holds one entry here.
                    Dim arrLVPendingTasksAttachAttachmentsString As String()
                    If Not IsNothing(arrLVPendingTasksAttachAttachments) Then
                        ReDim arrLVPendingTasksAttachAttachmentsString(arrLVPendingTasksAttachAttachments.Count - 1)
                        For delLocalCounter As Integer = 0 To arrLVPendingTasksAttachAttachments.Count - 1
                            arrLVPendingTasksAttachAttachmentsString(delLocalCounter) = arrLVPendingTasksAttachAttachments(delLocalCounter).ToString()
                        Next
                    End If

                    Dim arrLVPendingTasksAttachAttachmentNamesString As String()
                    If Not IsNothing(arrLVPendingTasksAttachAttachmentNames) Then
                        ReDim arrLVPendingTasksAttachAttachmentNamesString(arrLVPendingTasksAttachAttachmentNames.Count - 1)
                        For delLocalCounter As Integer = 0 To arrLVPendingTasksAttachAttachmentNames.Count - 1
                            arrLVPendingTasksAttachAttachmentNamesString(delLocalCounter) = arrLVPendingTasksAttachAttachmentNames(delLocalCounter).ToString()
                        Next
                    End If
                    '**OUTLOOK EMAIL **
                    strLVHeader = "<!DOCTYPE HTML PUBLIC '-//W3C//DTD HTML 4.0 Transitional//EN'>"
                    strLVHeader = strLVHeader + "<HTML><META http-equiv=Content-Type content='text/html; charset=iso-8859-1'>" + "<BODY>"
                    ' The mail body carries "A@B@c$D", which SendMailFuncWithAttachment replaces
                    ' with each member's USERNAME.
                    body2 = strLVHeader + "Dear A@B@c$D" + "<BR>System finds that some approvals are pending from your side.Please find the attached file for detail information." + "<BR>Regards" + "<BR><BR>Approval Escalation Authority.</BODY></HTML>"
                    ' This must be set before the call below, which reads the field for the name
                    ' lookup. Afterwards it keeps the last group's table, so later calls to
                    ' SendMailFuncWithAttachment from this instance also personalise against it.
                    objCVMailIdNameDataTable = dtLVmailId
                    ' Sent as HTML without the two image attachments, as one message per member
                    ' address.
                    SendMailFuncWithAttachment(strLVMailIdCommaSep, strLVEscalationMailSender, "Pending for Approval", body2, arrLVPendingTasksAttachAttachmentsString, arrLVPendingTasksAttachAttachmentNamesString, "", True, False)

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Returns encrypted string
    ''' </summary>
    ''' <param name="strLVIncomingText">String to be encrypted</param>
    ''' <returns>Encrypted String</returns>
    ''' <remarks></remarks>
    Friend Function ReturnEncryptedText(ByVal strLVIncomingText As String) As String
        ' The input is assigned as the UnCompressed value of a CompressedString built with UTF-8,
        ' and its Compressed value is returned. ReturnDecryptedText builds the same object with
        ' the same encoding and reads in the opposite direction.
        Dim csStr As New CompressedString(System.Text.Encoding.GetEncoding("utf-8"))
        csStr.UnCompressed = strLVIncomingText
        Return csStr.Compressed
    End Function
    ''' <summary>
    ''' Returns decrypted string
    ''' </summary>
    ''' <param name="strLVIncomingText">String to be decrypted</param>
    ''' <returns>Decrypted String</returns>
    ''' <remarks></remarks>
    Friend Function ReturnDecryptedText(ByVal strLVIncomingText As String) As String
        Dim csStr As New CompressedString(System.Text.Encoding.GetEncoding("utf-8"))
        csStr.Compressed = strLVIncomingText
        Return csStr.UnCompressed
    End Function
    ''' <summary>
    ''' Method the sends escalation email to authority 
    ''' </summary>
    ''' <param name="objLVMailDetailDataTable"></param>
    ''' <param name="arrLVGroupDetail"></param>
    ''' <param name="strLVEscalationMailSender"></param>
    ''' <remarks></remarks>
    Friend Sub SendEmailForApprovalEscalation(ByVal objLVMailDetailDataTable As DataTable, _
                                            ByVal arrLVGroupDetail As ArrayList, ByVal strLVEscalationMailSender As String, ByVal objLVDataTable As DataTable, ByVal objEscalableDictionary As Dictionary(Of String, String))

        ' Friend entry point to the private SendEscalationMail that forwards the dictionary, so
        ' the request reassignment stage runs whenever the caller passes a dictionary that is not
        ' Nothing.
        SendEscalationMail(objLVMailDetailDataTable, arrLVGroupDetail, strLVEscalationMailSender, objLVDataTable, objEscalableDictionary)
    End Sub


#End Region
End Class
