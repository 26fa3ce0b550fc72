' Sends e-mail for a submitted form. VerwerkEmail normalises the form type and either mails one
' templated message per row of a query (EmailList) or one message built from the form's fields
' (EmailForm). Both paths send through ASPControlFactory.VerstuurMail and return an HTML status
' string. SendMail instead uses a caller-supplied SmtpClient and wraps the body in
' emailmaster.html when that file exists.
Imports System.Net
Imports System.Net.Mail
Imports System.Configuration
Imports System
Imports System.Text
Imports FenteRio.FenteRio
Imports System.IO


Namespace SolverelEmailFactory

    Public Class AspxEmail


        Protected strFormType As String
        Public Shared Function VerwerkEmail(strFormType As String, strSql As String, strTemplate As String, objFormElements As SolverelParameterContainer) As String
            Dim strStatus As String = ""
            ' Send de email naar de gespecificeerde ontvanger
            Dim objSmtpMail As New SmtpClient(ConfigurationManager.AppSettings("emailhost"))
            Dim objMailCredential As New NetworkCredential()
            Dim objMailMessage As New MailMessage

            objMailCredential.UserName = ConfigurationManager.AppSettings("emailformto")
            objMailCredential.Password = ConfigurationManager.AppSettings("password")
            objSmtpMail.Credentials = objMailCredential
            objSmtpMail.UseDefaultCredentials = False
            objSmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network

            ' 'email_list', 'Email List' and 'EMAIL_LIST' all select the same branch. Any other
            ' type sends nothing and returns an empty string.
            strFormType = strFormType.Replace("_", " ").ToUpper()
            Select Case strFormType
                Case "EMAIL LIST"
                    ' Haal de html-template op

                    Dim strTitle As String
                    Dim strMessage As String

                    ' The title defaults to 'Volgt later' and the body to strTemplate. A row
                    ' column named emailtitel overrides the title again inside EmailList.
                    If SOLVERELHelperClass.FormHeeftElement("emailtitel") Then
                        strTitle = objFormElements.GetItemValue("emailtitel")
                    Else
                        strTitle = "Volgt later"
                    End If
                    If objFormElements.FindKey("emailtekst") Then
                        strMessage = objFormElements.GetItemValue("emailtekst")
                    Else
                        strMessage = strTemplate
                    End If

                    strSql = SOLVERELHelperClass.ProcessSQL(strSql, objFormElements, False, False)

                    Dim objDatabase As SOLVERELDatabase = SOLVERELHelperClass.GetConnection()
                    objDatabase.OpenConnection(False)

                    Dim objEmailSupply As SOLVERELSupplier = objDatabase.ExecuteSupply(strSql, True)

                    strStatus = EmailList(objEmailSupply, strTitle, strMessage)

                    objDatabase.CloseConnection(False)

                Case "EMAIL FORM"
                    strStatus = EmailForm(objFormElements, strTemplate)


            End Select
            Return strStatus
        End Function

        ''' <summary>
        ''' The first row is read before the Do, so an empty result gives a single 'no data' line
        ''' instead of an empty string. For each row the body is rebuilt from strHtml: '@@' becomes
        ''' '#' and '..nl' becomes '.nl', then the row's columns are filled in.
        ''' </summary>
        Private Shared Function EmailList(objSupplier As SOLVERELSupplier, strTitle As String, strHtml As String) As String
            Dim sbResult As New StringBuilder
            Dim objParameters As SolverelParameterContainer
            Dim j As Int16

            If objSupplier.Read() Then
                Do
                    Dim strContent As String
                    objParameters = objSupplier.GetCurrentRow()
                    strContent = strHtml.Replace("@@", "#")
                    strContent = strContent.Replace("..nl", ".nl")

                    ' Items are 1-based. Each #column# marker is replaced by that row's value, so
                    ' with column plaats = 'Utrecht', 'Plaats: @@plaats@@' becomes 'Plaats:
                    ' Utrecht'.
                    For j = 1 To objParameters.GetItemCount()
                        If objParameters.GetItemName(j) = "emailtitel" Then
                            strTitle = objParameters.GetItemValue(objParameters.GetItemName(j))
                        End If
                        strContent = strContent.Replace("#" & objParameters.GetItemName(j) & "#", objParameters.GetItemValue(objParameters.GetItemName(j)))
                    Next
                    ' Runs after the substitution, so any literal NULL text, including a value
                    ' written as NULL, shows as '--'.
                    strContent = strContent.Replace("NULL", "--")

                    Dim strStatus As String = ""

                    ' The recipient is the value of the first column, so the list query must
                    ' select the address first.
                    If Not ASPControlFactory.VerstuurMail(strTitle, strContent, ConfigurationManager.AppSettings("verzenderEmail"), objParameters.GetItemValue(objParameters.GetItemName(1)), strStatus) Then
                        sbResult.Append("Versturen email is mislukt<BR><BR>")
                    Else
                        sbResult.Append($"Versturen email naar {objParameters.GetItemValue(objParameters.GetItemName(1))} is gelukt<BR>")
                    End If
                Loop While objSupplier.Read()
            Else
                sbResult.Append("Geen gegevens gevonden voor e-mailing<br>")
            End If
            Return sbResult.ToString()
        End Function

        ''' <summary>
        ''' Only Nothing is skipped. An empty or malformed address makes MailAddress throw, which
        ''' SendMail catches and logs.
        ''' </summary>
        Private Shared Sub ToevoegenOntvanger(objMailMessage As MailMessage, strEmail As String)
            If IsNothing(strEmail) Then Exit Sub
            objMailMessage.To.Add(New MailAddress(strEmail))
        End Sub

        ''' <summary>
        ''' Fills the template from the form fields, passes it through
        ''' SOLVERELConditionCommand.ProcessCommand and joins the returned pieces back into one
        ''' body. The recipient is the ontvangerEmail setting. Returns an empty string on success
        ''' and a failure line otherwise.
        ''' </summary>
        Private Shared Function EmailForm(colPara As SolverelParameterContainer, strTemplate As String)
            Dim strStatus As String = ""
            Dim strInhoud As String = ProcessMessage(strTemplate, colPara)
            ' parameters to screen message
            Dim arrCommands As Array = SOLVERELConditionCommand.ProcessCommand(strInhoud)
            Dim strMessage As String
            strInhoud = ""
            For Each strMessage In arrCommands
                strInhoud += strMessage
            Next

            ' parameters aan email
            If Not colPara.FindKey("email") Then
                colPara.AddParameter("email", ConfigurationManager.AppSettings("emailformto"))
            End If

            Dim strResult As String = ""
            If Not ASPControlFactory.VerstuurMail("Webformulier", strInhoud, ConfigurationManager.AppSettings("verzenderEmail"), ConfigurationManager.AppSettings("ontvangerEmail"), strResult) Then
                strStatus += "<br>Mail NIET vderstuurd"
            End If
            Return strStatus
        End Function

        ''' <summary>
        ''' Returns False instead of throwing; any exception, including an SMTP failure or the lack
        ''' of an HttpContext, is logged through Error2Log. The body is marked HTML only when '&gt;'
        ''' occurs after the first character, because IndexOf must be above 0. MapPath resolves
        ''' emailmaster.html relative to the current request, and its #message# marker receives the
        ''' message.
        ''' </summary>
        Shared Function SendMail(objSmtpMail As SmtpClient, objMailMessage As MailMessage, strTitle As String, strMessage As String, strTo As String) As Boolean
            Dim blnStatus As Boolean = True
            Try
                objMailMessage.Subject = strTitle
                objMailMessage.From = New MailAddress(ConfigurationManager.AppSettings("emailformfrom"), ConfigurationManager.AppSettings("emailformfrom"))

                If strMessage.IndexOf(">") > 0 Then
                    objMailMessage.IsBodyHtml = True
                End If
                ' Laad de html-template van de server
                Dim strPath = System.Web.HttpContext.Current.Server.MapPath("emailmaster.html")
                If System.IO.File.Exists(strPath) Then
                    Dim strMaster As String = System.IO.File.ReadAllText(strPath)
                    objMailMessage.Body = strMaster.Replace("#message#", strMessage)
                Else
                    objMailMessage.Body = strMessage
                End If

                ' stel het ontvanger e-mailadres van de email in
                ToevoegenOntvanger(objMailMessage, strTo)
                ' zend de mail
                objSmtpMail.Send(objMailMessage)
            Catch ex As Exception
                SOLVERELHelperClass.Error2Log(ex)
                blnStatus = False
            End Try
            Return blnStatus
        End Function

        ''' <summary>
        ''' Applies the same '@@' to '#' conversion as EmailList before ProcessStatement, so
        ''' templates stored with @@ markers are handled alike on both paths.
        ''' </summary>
        Private Shared Function ProcessMessage(strMessage As String, colPara As SolverelParameterContainer) As String
            strMessage = strMessage.Replace("@@", "#")
            strMessage = colPara.ProcessStatement(strMessage, False)
            Return strMessage
        End Function

    End Class

End Namespace
