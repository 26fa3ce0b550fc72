Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net

Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Net.Mail

Namespace FenteRio
''' <summary>
''' Shared helpers for ASP.NET pages: they send mail, read single values or rows from WEBTEXT-style
''' tables through SOLVERELDatabase, bind query results to list controls, and copy values between a
''' control tree and a SolverelParameterContainer in both directions. Almost every database helper
''' catches its own exceptions, logs them through SOLVERELHelperClass.Error2Log and returns an empty
''' result ("", an empty container or an empty DataSet), so callers get no exception.
''' </summary>
Public Class ASPControlFactory

    ''' <summary>
    ''' Sends an HTML mail to emailadres. The sender address from appSetting "verzenderadres" is
    ''' also the display name and the SMTP user name. On success strMelding gets a fixed message and
    ''' the result is True. On any exception the error is logged, strMelding gets the full exception
    ''' text including the stack trace, and the result is False.
    ''' </summary>
    Public Shared Function VerstuurMail(onderwerp As String, bericht As String, afzender As String, emailadres As String, ByRef strMelding As String) As Boolean

        Try

            Dim oMailMessage As New MailMessage()
            Dim oSmtpClient As New SmtpClient()
            Dim oNetworkCredential As New NetworkCredential()

            oMailMessage.From = New MailAddress(ConfigurationManager.AppSettings("verzenderadres"), ConfigurationManager.AppSettings("verzenderadres"))
            oMailMessage.To.Add(New MailAddress(emailadres, emailadres))
            oMailMessage.IsBodyHtml = True

            oMailMessage.Subject = onderwerp
            oMailMessage.Body = bericht

            oNetworkCredential.UserName = ConfigurationManager.AppSettings("verzenderadres")
            oNetworkCredential.Password = ConfigurationManager.AppSettings("verzenderpassword")

            ' This is set before Credentials is assigned, because setting UseDefaultCredentials to
            ' True replaces Credentials with the process's default credentials.
            oSmtpClient.UseDefaultCredentials = False
            oSmtpClient.Credentials = oNetworkCredential
            oSmtpClient.Host = ConfigurationManager.AppSettings("emailhost")
            oSmtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
            ' Send is synchronous, so an unreachable host or rejected login throws here and ends
            ' in the Catch below.
            oSmtpClient.Send(oMailMessage)

            strMelding = "Mail verstuurd"

            Return True

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

            strMelding = ex.ToString

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Loads the first WEBCONTROL row with the given name, joined with its type's template, header
    ''' and footer, into a new SOLVERELControl. Only rows whose weblevelid does not exceed the
    ''' current login level are considered. When nothing matches or an error occurs, the returned
    ''' control is the untouched new instance.
    ''' </summary>
    Public Shared Function CreateSingleControl(controlname As String) As SOLVERELControl

        Dim conSOLVERELPara As New SolverelParameterContainer
        Dim objSOLVERELControl As New SOLVERELControl

        ' Single quotes in controlname are doubled before formatting, so a name such as O'Brien
        ' becomes O''Brien inside the literal. The login level is inserted as a bare number.
        Try

            'Zet in een 1-regelige result
            Dim strSql As String = String.Format("SELECT WEBCONTROL.*, WEBCONTROLTYPE.controltypetemplate, controltypeheader, controltypefooter FROM WEBCONTROL, WEBCONTROLTYPE " & _
                                                 "WHERE WEBCONTROL.controltype = WEBCONTROLTYPE.type " &
                                                 "AND controlname= '{0}' " &
                                                 "AND WEBCONTROL.weblevelid <= {1} " &
                                                 "ORDER BY ControlOrder", Replace(controlname, "'", "''"), SOLVERELSessionCookie.GetLoginLevel())
            Dim dbDB As SOLVERELDatabase = SOLVERELHelperClass.GetConnection()

            dbDB.OpenConnection(False)

            Dim solverel_supply As SOLVERELSupplier = dbDB.ExecuteSupply(strSql, True)

            ' Only the first row in ControlOrder order is used; any further matches are ignored.
            If solverel_supply.Read Then

                conSOLVERELPara = solverel_supply.GetCurrentRow

                objSOLVERELControl.Parameters2Control(conSOLVERELPara)

            End If

            dbDB.CloseConnection(True)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return objSOLVERELControl

    End Function

    ''' <summary>
    ''' Encodes the text as UTF-16 (Encoding.Unicode), encrypts it with AES and returns Base64. Key
    ''' and IV are both derived with Rfc2898DeriveBytes from the fixed passphrase and salt in this
    ''' method. Decrypt derives them the same way, so equal inputs always yield equal output.
    ''' </summary>
    Public Shared Function Encrypt(clearText As String) As String

        Dim EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

        Dim clearBytes As Byte() = Encoding.Unicode.GetBytes(clearText)

        Using encryptor As Aes = Aes.Create()

            Dim pdb As New Rfc2898DeriveBytes(EncryptionKey, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, _
             &H0, &H0, &H0, &H0, &H0, _
             &H0, &H0})

            ' GetBytes continues the same derived byte stream: the first 32 bytes become the key
            ' and the next 16 the IV. Decrypt must request them in the same order and sizes to get
            ' matching values.
            encryptor.Key = pdb.GetBytes(32)

            encryptor.IV = pdb.GetBytes(16)

            Using ms As New MemoryStream()

                Using cs As New CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write)

                    cs.Write(clearBytes, 0, clearBytes.Length)

                    ' Closing the CryptoStream writes the final padded block into ms; without it
                    ' ToArray would miss the last block. MemoryStream.ToArray still works after
                    ' the stream has been closed.
                    cs.Close()

                End Using

                clearText = Convert.ToBase64String(ms.ToArray())

            End Using

        End Using

        Return clearText

    End Function

    ''' <summary>
    ''' Reverses Encrypt and expects Base64 text produced by it. Invalid Base64 throws
    ''' FormatException. Data encrypted with other key material usually fails with a
    ''' CryptographicException at Close. There is no Try here, so these exceptions reach the caller.
    ''' </summary>
    Public Shared Function Decrypt(cipherText As String) As String

        Dim EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)

        Using encryptor As Aes = Aes.Create()

            Dim pdb As New Rfc2898DeriveBytes(EncryptionKey, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, _
             &H0, &H0, &H0, &H0, &H0, _
             &H0, &H0})

            encryptor.Key = pdb.GetBytes(32)

            encryptor.IV = pdb.GetBytes(16)

            Using ms As New MemoryStream()

                Using cs As New CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write)

                    cs.Write(cipherBytes, 0, cipherBytes.Length)

                    cs.Close()

                End Using

                ' UTF-16 decoding matches the Encoding.Unicode used by Encrypt; any other encoding
                ' would garble the text.
                cipherText = Encoding.Unicode.GetString(ms.ToArray())

            End Using

        End Using

        Return cipherText

    End Function

    ''' <summary>
    ''' Returns only the waarde_tekst column of the WEBTEKST row named Naam.
    ''' </summary>
    Public Shared Function GetWebTekst(Naam As String) As String

        Return GetWebTekst(Naam, True, False)

    End Function

    ''' <summary>
    ''' Returns only the waarde_memo column of the WEBTEKST row named Naam.
    ''' </summary>
    Public Shared Function GetWebTekstMemo(Naam As String) As String

        Return GetWebTekst(Naam, False, True)

    End Function

    ''' <summary>
    ''' Appends waarde_tekst and/or waarde_memo from the first matching WEBTEKST row, in that order,
    ''' depending on the flags. Both flags False, no matching row or an error all give "". The
    ''' statement goes through SOLVERELSessionCookie.ProcessSql before it runs.
    ''' </summary>
    Public Shared Function GetWebTekst(Naam As String, blnTekst As Boolean, blnMemo As Boolean) As String

        Dim tekst As String = ""
        Dim dbDB As SOLVERELDatabase
        Dim solverel_supply As SOLVERELSupplier
        Dim conSOLVERELPara As SolverelParameterContainer

        Try

            dbDB = New SOLVERELDatabase

            'Zet in een 1-regelige result
            Dim strSql As String = SOLVERELSessionCookie.ProcessSql("Select waarde_tekst, waarde_memo FROM WEBTEKST WHERE naam = '" & Replace(Naam, "'", "''") & "' ")

            dbDB.OpenConnection(False)

            solverel_supply = dbDB.ExecuteSupply(strSql, True)

            If solverel_supply.Read Then

                conSOLVERELPara = solverel_supply.GetCurrentRow

                If blnTekst Then
                    tekst = tekst & conSOLVERELPara.GetItemValue("waarde_tekst")
                End If

                If blnMemo Then
                    tekst = tekst & conSOLVERELPara.GetItemValue("waarde_memo")
                End If

            End If

            dbDB.CloseConnection(True)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return tekst

    End Function

    ''' <summary>
    ''' Builds concatenated "&lt;li&gt;&lt;a href=...&gt;" items from the first intAantal rows of
    ''' strSql. The href is strLink followed by the Sleutel column, and the link text is the Titel
    ''' column. Values are inserted as they are.
    ''' </summary>
    Public Shared Function TopLinks2Li(strLink As String, strSql As String, intAantal As Int16, Sleutel As String, Titel As String) As String

        Dim html As String = ""

        Dim dbDB As SOLVERELDatabase
        Dim solverel_supply As SOLVERELSupplier
        Dim conSOLVERELPara As SolverelParameterContainer

        Dim i As Int16 = 0

        Try

            dbDB = New SOLVERELDatabase

            strSql = SOLVERELSessionCookie.ProcessSql(strSql)

            dbDB.OpenConnection(False)
            solverel_supply = dbDB.ExecuteSupply(strSql, True)

            While solverel_supply.Read

                i += 1

                ' The counter is raised after each successful Read, so with intAantal 3 rows one
                ' to three are rendered and the fourth Read sets i to 4 and leaves the loop. With
                ' intAantal 0 or less the result is "".
                If i > intAantal Then Exit While

                conSOLVERELPara = solverel_supply.GetCurrentRow

                html = html & "<li><a href='" & strLink & conSOLVERELPara.GetItemValue(Sleutel) & "' >" & conSOLVERELPara.GetItemValue(Titel) & "</a></li>"

            End While

            ' Exit While lands here, so the connection is still closed when the row limit is
            ' reached.
            dbDB.CloseConnection(True)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return html

    End Function

    ''' <summary>
    ''' The same list of links, with the Webpage column as key and PageTitle as text.
    ''' </summary>
    Public Shared Function TopContent2Li(strLink As String, strSql As String, intAantal As Int16) As String

        Return TopLinks2Li(strLink, strSql, intAantal, "Webpage", "PageTitle")

    End Function

    ''' <summary>
    ''' Collects the values of all input controls in the tree into a new container, keyed by
    ''' lower-cased control ID; see ProcessSingleControl for the value format per control type.
    ''' </summary>
    Public Shared Function Controls2ParameterContainer(objCtrls As ControlCollection) As SolverelParameterContainer

        Dim conPara As New SolverelParameterContainer

        For Each objCtrl As Control In objCtrls
            ProcessControls(objCtrl, conPara)
        Next

        Return conPara

    End Function

    ''' <summary>
    ''' Runs a modifying statement against appSetting "connectionstring" with an empty parameter
    ''' container. The success flag is passed to CloseConnection, and the database object's error
    ''' message is returned. On an exception the error is logged and ex.Message is returned.
    ''' </summary>
    Public Shared Function ExecuteModifyService(strSql As String) As String

        Dim dbDB As New SOLVERELDatabase(ConfigurationManager.AppSettings("connectionstring"))

        Try

            dbDB.OpenConnection(False)

            Dim blnResult As Boolean = dbDB.ExecuteModify(strSql, New SolverelParameterContainer)

            dbDB.CloseConnection(blnResult)

            Return dbDB.GetErrorMessage

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

            Return ex.Message

        End Try

    End Function

    ''' <summary>
    ''' The same as the overload above, but the connection string is read from the appSetting whose
    ''' key is connectionname.
    ''' </summary>
    Public Shared Function ExecuteModifyService(strSql As String, connectionname As String) As String

        Dim dbDB As New SOLVERELDatabase(ConfigurationManager.AppSettings(connectionname))

        Try

            dbDB.OpenConnection(False)

            Dim blnResult As Boolean = dbDB.ExecuteModify(strSql, New SolverelParameterContainer)

            dbDB.CloseConnection(blnResult)

            Return dbDB.GetErrorMessage

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

            Return ex.Message

        End Try

    End Function


    Public Shared Sub Sql2ListControl(sql As String, control As ListControl, valueField As String, displayField As String)

        Sql2ListControl(sql, control, valueField, displayField, ConfigurationManager.AppSettings("connectionstring"))

    End Sub

    ''' <summary>
    ''' codelistname goes in unchanged as a bracketed column name, and codelistvalue goes in as the
    ''' raw content of IN(...). The caller must therefore pass an SQL list such as 'A','B'. The
    ''' UNION adds one prompt row with an empty value taken from WEBDEFAULT. UNION removes
    ''' duplicates, so there is one prompt row however many rows WEBDEFAULT holds, and none if it is
    ''' empty. The leading space in the prompt text sorts it ahead of descriptions that start with a
    ''' letter or digit.
    ''' </summary>
    Public Shared Sub CodeList2Control(codelistname As String, codelistvalue As String, control As ListControl)

        Dim strSql As String = String.Format("SELECT [searchcode],[description] FROM WEBCODELIST  WHERE [{0}] IN({1}) UNION SELECT '', ' -- Maak je keuze-- ' FROM WEBDEFAULT ORDER BY [description]", codelistname, codelistvalue)

        Sql2ListControl(strSql, control, "searchcode", "description", ConfigurationManager.AppSettings("connectionstring"))

    End Sub

    Public Shared Sub WebLevel2Control(control As ListControl)

        ' ORDER BY 1 sorts on weblevelid, so the empty-value prompt row from WEBDEFAULT comes
        ' first.
        Dim strSql As String = "SELECT [weblevelid],[weblevel] FROM WEBLEVEL UNION SELECT '', ' -- Maak je keuze-- ' FROM WEBDEFAULT ORDER BY 1"

        Sql2ListControl(strSql, control, "weblevelid", "weblevel", ConfigurationManager.AppSettings("connectionstring"))

    End Sub


    ''' <summary>
    ''' Runs the statement through ProcessSql and binds the resulting DataSet to the list control.
    ''' With a DataSet as source and no DataMember, DataBind uses its first table. When
    ''' Statement2DataSet failed, it returns a DataSet with no tables, and the control is left
    ''' unbound.
    ''' </summary>
    Public Shared Sub Sql2ListControl(sql As String, control As ListControl, valueField As String, displayField As String, connection As String)

        sql = SOLVERELSessionCookie.ProcessSql(sql)

        Dim ds As DataSet = Statement2DataSet(sql, connection)

        If ds.Tables.Count > 0 Then

            control.DataSource = ds

            control.DataValueField = valueField

            control.DataTextField = displayField

            control.DataBind()

        End If

    End Sub

    ''' <summary>
    ''' Builds a DataColumn expression that concatenates every column except the first with ", "
    ''' between them. For columns id, naam, plaats the result is "naam + ', ' + plaats". With a
    ''' single column the result is "".
    ''' </summary>
    Private Shared Function Columns2Expression(objCols As DataColumnCollection) As String

        Dim i As Integer

        Dim strResult As String = ""

        For i = 1 To objCols.Count - 1

            If strResult.Length() > 0 Then strResult = strResult & " + ', ' + "

            strResult = strResult & objCols(i).ColumnName

        Next

        Return strResult

    End Function

    ''' <summary>
    ''' Binds the first column as the value and a computed DisplayColumn joining all remaining
    ''' columns as the text. Unlike the five-argument overload, this one does not pass the SQL
    ''' through ProcessSql.
    ''' </summary>
    Public Shared Sub Sql2ListControl(sql As String, control As ListControl)

        Dim ds As DataSet = Statement2DataSet(sql)

        If ds.Tables.Count > 0 Then

            ' An expression column is recalculated by the DataTable itself, so every row gets its
            ' display text without a loop.
            Dim oCol As New DataColumn("DisplayColumn", GetType(String), Columns2Expression(ds.Tables(0).Columns))

            ds.Tables(0).Columns.Add(oCol)

            control.DataSource = ds

            control.DataValueField = ds.Tables(0).Columns(0).ColumnName

            control.DataTextField = "DisplayColumn"

            control.DataBind()

        End If

    End Sub

    ''' <summary>
    ''' Returns the complete result set as a DataSet. SupplierIsDataSet is called between opening
    ''' the connection and executing, and the result is then taken whole through GetDataSet rather
    ''' than read row by row. On an error the initial empty DataSet with zero tables is returned.
    ''' </summary>
    Public Shared Function Statement2DataSet(sql As String, connection As String) As DataSet

        Dim dSet As New DataSet

        Try

            Dim dbDB As New SOLVERELDatabase(connection)
            dbDB.OpenConnection(False)
            dbDB.SupplierIsDataSet()
            dSet = dbDB.ExecuteSupply(sql, False).GetDataSet()
            dbDB.CloseConnection(False)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return dSet

    End Function

    Public Shared Function Statement2DataSet(sql As String) As DataSet

        Return Statement2DataSet(sql, ConfigurationManager.AppSettings("connectionstring"))

    End Function

    ''' <summary>
    ''' Returns the first row of sql on the connection strCon, or an empty container when there are
    ''' no rows or an error occurs. The SQL is executed as given.
    ''' </summary>
    Public Shared Function Statement2SingleRow(sql As String, strCon As String) As SolverelParameterContainer

        Dim conSOLVERELPara As New SolverelParameterContainer

        Try

            Dim solverel_supply As SOLVERELSupplier
            Dim dbDB As SOLVERELDatabase = SOLVERELHelperClass.GetConnection(strCon)

            dbDB.OpenConnection(False)

            solverel_supply = dbDB.ExecuteSupply(sql, True)

            If solverel_supply.Read Then

                conSOLVERELPara = solverel_supply.GetCurrentRow

            End If

            dbDB.CloseConnection(True)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return conSOLVERELPara

    End Function

    ''' <summary>
    ''' Delegates to GetSqlStatement, which uses the default SOLVERELDatabase constructor, not the
    ''' two-argument overload above.
    ''' </summary>
    Public Shared Function Statement2SingleRow(sql As String) As SolverelParameterContainer

        Return GetSqlStatement(sql)

    End Function

    ''' <summary>
    ''' Reads form_sql from the WEBFORM row with this title and form_type 'Source code'. The title's
    ''' quotes are doubled, and an exception yields "".
    ''' </summary>
    Public Shared Function GetFormSqlStatement(strTitle As String) As String

        Dim strResult As String = ""

        Try

            Dim conSOLVERELPara As SolverelParameterContainer = GetSqlStatement("SELECT form_sql FROM WEBFORM WHERE form_title = '" & Replace(strTitle, "'", "''") & "' AND form_type = 'Source code'")

            strResult = conSOLVERELPara.GetItemValue("form_sql")

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Runs strSql on a SOLVERELDatabase created without a connection string and returns its first
    ''' row. With no rows or on error, the result is an empty container.
    ''' </summary>
    Public Shared Function GetSqlStatement(strSql As String) As SolverelParameterContainer

        Dim dbDB As SOLVERELDatabase
        Dim solverel_supply As SOLVERELSupplier

        Dim conSOLVERELPara As New SolverelParameterContainer

        Try

            dbDB = New SOLVERELDatabase

            dbDB.OpenConnection(False)

            solverel_supply = dbDB.ExecuteSupply(strSql, True)

            If solverel_supply.Read Then

                conSOLVERELPara = solverel_supply.GetCurrentRow

            End If

            dbDB.CloseConnection(True)

        Catch ex As Exception

            SOLVERELHelperClass.Error2Log(ex)

        End Try

        Return conSOLVERELPara

    End Function

    ''' <summary>
    ''' The reverse of Controls2ParameterContainer: it fills every control whose ID exists as a key
    ''' in colPara, at any depth of the tree.
    ''' </summary>
    Public Shared Sub ParameterContainer2Controls(objCtrls As ControlCollection, colPara As SolverelParameterContainer)

        For Each objCtrl As Control In objCtrls
            ProcessParameters(objCtrl, colPara)
        Next

    End Sub

    ''' <summary>
    ''' Each top-level control is processed once. Because every child is handled both in its
    ''' parent's loop and again at the start of its own recursive call, each descendant reaches
    ''' ProcessSingleControl twice, with the same ID and value each time.
    ''' </summary>
    Private Shared Sub ProcessControls(objCtrl As Control, ByRef colPara As SolverelParameterContainer)

        ProcessSingleControl(objCtrl, colPara)

        For Each objCtrl_Sub As Control In objCtrl.Controls

            ProcessSingleControl(objCtrl_Sub, colPara)

            ProcessControls(objCtrl_Sub, colPara)

        Next

    End Sub

    ''' <summary>
    ''' This uses the same traversal as ProcessControls, so descendants are written twice. The
    ''' second write assigns the same value.
    ''' </summary>
    Private Shared Sub ProcessParameters(objCtrl As Control, ByRef colPara As SolverelParameterContainer)

        ProcessSingleParameter(objCtrl, colPara)

        'Verwerk de childs
        For Each objCtrl_Sub As Control In objCtrl.Controls

            ProcessSingleParameter(objCtrl_Sub, colPara)

            'Zorg ervoor dat de substructures ook worden meegenomen
            ProcessParameters(objCtrl_Sub, colPara)

        Next

    End Sub

    ''' <summary>
    ''' Adds one parameter for a recognised input control, picking the control kind by its type
    ''' name. Only the exact WebControls types listed match; subclasses and HTML controls report
    ''' another name and are skipped.
    ''' </summary>
    Private Shared Sub ProcessSingleControl(objCtrl As Control, ByRef colPara As SolverelParameterContainer)

        Dim objList As ListBox
        Dim objDropdown As DropDownList
        Dim objCheckbox As CheckBox
        Dim objCheckboxList As CheckBoxList
        Dim objRadiobutton As RadioButtonList
        Dim objTextbox As TextBox
        Dim objCalendar As Calendar
        Dim objHidden As HiddenField

        Const c_strSeparator As String = ","
        Dim strValue As String = ""

        Dim strCtrl As String = objCtrl.ToString

        ' Mono's CheckBoxList holds a CheckBox without an ID; like ProcessSingleParameter, skip controls without one.
        If objCtrl.ID Is Nothing Then Exit Sub

        ' For example, "System.Web.UI.WebControls.TextBox" becomes "TextBox"; a type outside that
        ' namespace keeps its full name and matches no case.
        strCtrl = strCtrl.Replace("System.Web.UI.WebControls.", "")

        Select Case strCtrl

            Case "DropDownList"

                objDropdown = DirectCast(objCtrl, DropDownList)

                colPara.AddParameter(objCtrl.ID.ToLower(), objDropdown.SelectedValue, "String")

            Case "CheckBox"

                objCheckbox = DirectCast(objCtrl, CheckBox)

                ' The check state is stored as "1" or "0", which ProcessSingleParameter turns back
                ' into Checked by comparing with "1".
                If objCheckbox.Checked = True Then

                    colPara.AddParameter(objCtrl.ID.ToLower, "1", "String")

                Else

                    colPara.AddParameter(objCtrl.ID.ToLower, "0", "String")

                End If

            Case "CheckBoxList"

                objCheckboxList = DirectCast(objCtrl, CheckBoxList)

                For Each objListItem As ListItem In objCheckboxList.Items

                    If objListItem.Selected Then

                        If strValue.Length > 0 Then strValue = strValue & c_strSeparator
                        strValue = strValue & objListItem.Value

                    End If

                Next

                ' Selected values are joined with commas, so selecting A and C gives "A,C". With
                ' nothing selected, "-999" is stored instead of an empty string.
                If strValue.Length = 0 Then strValue = "-999"

                colPara.AddParameter(objCtrl.ID.ToLower, strValue, "String")

            Case "RadioButtonList"

                objRadiobutton = DirectCast(objCtrl, RadioButtonList)

                colPara.AddParameter(objCtrl.ID.ToLower, objRadiobutton.SelectedValue, "String")

            Case "ListBox"

                objList = DirectCast(objCtrl, ListBox)

                colPara.AddParameter(objCtrl.ID.ToLower, objList.SelectedValue, "String")

            Case "TextBox"

                objTextbox = DirectCast(objCtrl, TextBox)

                'Check of de inhoud van de texbox een datum is.
                If SOLVERELHelperClass.IsDatum(objTextbox.Text) Then

                    ' The text is stored unchanged; only the type tag tells the container that it
                    ' holds a date.
                    colPara.AddParameter(objCtrl.ID.ToLower(), objTextbox.Text, "DBTYPE_DATE")

                Else

                    colPara.AddParameter(objCtrl.ID.ToLower(), objTextbox.Text, "String")

                End If

            Case "HiddenField"

                objHidden = DirectCast(objCtrl, HiddenField)

                colPara.AddParameter(objCtrl.ID.ToLower(), objHidden.Value, "String")

            Case "Calendar"

                objCalendar = DirectCast(objCtrl, Calendar)

                ' With no date selected, SelectedDate is DateTime.MinValue, so "0001-01-01" is
                ' stored.
                colPara.AddParameter(objCtrl.ID.ToLower, objCalendar.SelectedDate.ToString("yyyy-MM-dd"), "String")


        End Select

    End Sub

    ''' <summary>
    ''' Writes a container value into a control only when the control has an ID and FindKey finds
    ''' that ID. Unlike ProcessSingleControl, it also handles Label, so labels are filled but never
    ''' read back.
    ''' </summary>
    Private Shared Sub ProcessSingleParameter(objCtrl As Control, ByRef colPara As SolverelParameterContainer)

        Dim strCtrl As String = objCtrl.ToString

        strCtrl = strCtrl.Replace("System.Web.UI.WebControls.", "")

        Dim objList As ListBox
        Dim objDropdown As DropDownList
        Dim objCheckbox As CheckBoxList
        Dim objRadiobutton As RadioButtonList
        Dim objTextbox As TextBox
        Dim objCalendar As Calendar
        Dim objHidden As HiddenField
        Dim objLabel As Label

        Dim strId As String = objCtrl.ID

        If strId IsNot Nothing Then

            If colPara.FindKey(strId) Then

                Select Case strCtrl

                    Case "DropDownList"

                        objDropdown = DirectCast(objCtrl, DropDownList)

                        objDropdown.SelectedValue = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "CheckBox"

                        ' Only the exact string "1" checks the box; any other value unchecks it.
                        DirectCast(objCtrl, CheckBox).Checked = colPara.GetItemValue4Control(objCtrl.ID) = "1"

                    Case "CheckBoxList"

                        objCheckbox = DirectCast(objCtrl, CheckBoxList)

                        Dim strValue As String = colPara.GetItemValue4Control(objCtrl.ID)

                        For Each objListItem As ListItem In objCheckbox.Items

                            ' Wrapping both sides in commas stops partial matches. With stored
                            ' "3,12", item "1" looks for ",1," in ",3,12," and stays unselected,
                            ' while item "12" is selected. The "-999" stored for an empty list
                            ' selects nothing unless an item has that value.
                            If ("," & strValue & ",").Contains("," & objListItem.Value & ",") Then
                                objListItem.Selected = True
                            Else
                                objListItem.Selected = False
                            End If

                        Next

                    Case "RadioButtonList"

                        objRadiobutton = DirectCast(objCtrl, RadioButtonList)

                        objRadiobutton.SelectedValue = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "ListBox"

                        objList = DirectCast(objCtrl, ListBox)

                        objList.SelectedValue = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "TextBox"

                        objTextbox = DirectCast(objCtrl, TextBox)

                        objTextbox.Text = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "Label"

                        objLabel = DirectCast(objCtrl, Label)

                        objLabel.Text = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "HiddenField"

                        objHidden = DirectCast(objCtrl, HiddenField)

                        objHidden.Value = colPara.GetItemValue4Control(objCtrl.ID)

                    Case "Calendar"

                        objCalendar = DirectCast(objCtrl, Calendar)

                        ' This case reads GetItemValue instead of GetItemValue4Control. CDate
                        ' parses with the current culture and throws InvalidCastException on text
                        ' that is not a date.
                        objCalendar.SelectedDate = CDate(colPara.GetItemValue(objCtrl.ID))

                End Select

            End If

        End If

    End Sub


    ''' <summary>
    ''' Adds one option per row, using the row's Value and Display entries from
    ''' GetCurrentRowAsLookup. The SQL first goes through ProcessStatement of an empty container.
    ''' The connection is opened outside the Try, so Finally closes it only once opening has
    ''' succeeded. Read errors still propagate after the close.
    ''' </summary>
    Public Sub FillOptionList(objCtrl As System.Web.UI.HtmlControls.HtmlSelect, strSql As String)

        Dim dbDB As New SOLVERELDatabase(ConfigurationManager.AppSettings("connectionstring"))
        Dim solverel_supply As SOLVERELSupplier
        Dim conValues As Collection
        Dim conSOLVERELPara As New SolverelParameterContainer

        dbDB.OpenConnection(False)

        Try

            strSql = conSOLVERELPara.ProcessStatement(strSql, False)

            solverel_supply = dbDB.ExecuteSupply(strSql, True)

            While solverel_supply.Read

                conValues = solverel_supply.GetCurrentRowAsLookup

                objCtrl.Items.Add(New ListItem(CStr(conValues("Display")), CStr(conValues("Value"))))

            End While

        Finally

            dbDB.CloseConnection(True)

        End Try

        ' The prompt option with value "-1" is appended after the database rows, also when the
        ' query returned none; its text is appSetting "mldMaakkeuze" passed through
        ' ProcessLanguage.
        objCtrl.Items.Add(New ListItem(SOLVERELHelperClass.ProcessLanguage(ConfigurationManager.AppSettings("mldMaakkeuze")), "-1"))

    End Sub

End Class
End Namespace
