Imports System.Configuration
Imports System.Web

Namespace FenteRio
''' <summary>
''' Holds the controls of one form in a VB Collection keyed by control name. Rows whose type is a
''' command are not stored; they fill the SQL command fields of the owning FormFactory2018.
''' </summary>
Public Class SOLVERELControlContainer


    ''' <summary>
    ''' The Collection is 1-based and keyed by ControlName, and its keys are case-insensitive;
    ''' FindKey checks upper-cased names before each Add.
    ''' </summary>
    Private objCol As New Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' The owner is set by the constructor. AddControl writes command SQL into it and hands it to
    ''' every control.
    ''' </summary>
    Private objFF As FormFactory2018
    ''' <summary>
    ''' Set to True by AddControl as soon as a control of an edit type is added, and never reset
    ''' here.
    ''' </summary>
    Public Property HasEditControl As Boolean = False

    ''' <summary>
    ''' Command types, matched upper-cased, overwrite the matching field on the form factory and are
    ''' not stored, so a later row of the same type wins. Other types are stored unless a control
    ''' with that name already exists in any case, in which case the first one is kept. The
    ''' edit-type check runs for every control, command types included.
    ''' </summary>
    Public Sub AddControl(Control As SOLVERELControl)
        Control.FormFactory = objFF
        Select Case Control.ControlType.ToUpper
            Case "INSERTCOMMAND"
                objFF.InsertCommand = Control.GetControlSQL()
            Case "SELECTCOMMAND"
                objFF.SelectCommand = Control.GetControlSQL()
            Case "SEARCHCOMMAND"
                objFF.SearchCommand = Control.GetControlSQL()
            Case "DELETECOMMAND"
                objFF.DeleteCommand = Control.GetControlSQL()
            Case "UPDATECOMMAND"
                objFF.UpdateCommand = Control.GetControlSQL()
            Case "EMAILCOMMAND"
                objFF.EmailCommand = Control.GetControlSQL()
                objFF.EmailTemplate = Control.ControlText
            Case Else
                If Not FindKey(Control.ControlName) Then
                    objCol.Add(Control, Control.ControlName)
                End If
        End Select
        ' This is a substring search in the comma-joined list, done after upper-casing, so
        ' "combobox" counts as an edit control.
        If "BUTTON,SINGLELINEEDIT,MULTILINEEDIT,COMBOBOX".Contains(Control.ControlType.ToUpper) Then
            HasEditControl = True
        End If

    End Sub
    Sub New(FormFactory As FormFactory2018)
        objFF = FormFactory
    End Sub
    ''' <summary>
    ''' Counts stored controls only; command rows are not in the collection. The Integer count is
    ''' narrowed to Short.
    ''' </summary>
    Public ReadOnly Property CollectionLength As Short
        Get
            Return objCol.Count()
        End Get
    End Property
    ''' <summary>
    ''' Loads the control rows of a form and passes each one to AddControl in ControlOrder. A
    ''' numeric argument is matched against webformid; any other text is matched against
    ''' WEBFORM.formtitle with single quotes doubled. Only controls whose weblevelid is at most the
    ''' session login level are returned. Errors are logged and swallowed, and controls added before
    ''' the failure stay in place.
    ''' </summary>
    Public Sub CreateControlContainer(webformid As String)
        Dim objControl As New SolverelParameterContainer

        Try
            Dim strSql As String
            Dim intWebformid As Integer

            If Integer.TryParse(webformid, intWebformid) Then
                ' Each control is joined to its WEBCONTROLTYPE row to pick up the type's template,
                ' header and footer.
                strSql = $"SELECT WEBCONTROL.*, WEBCONTROLTYPE.controltypetemplate, controltypeheader, controltypefooter FROM WEBCONTROL, WEBCONTROLTYPE WHERE WEBCONTROL.controltype = WEBCONTROLTYPE.type AND webformid = {webformid} AND WEBCONTROL.weblevelid <= {SOLVERELSessionCookie.GetLoginLevel()} ORDER BY ControlOrder"
            Else
                strSql = $"SELECT WEBCONTROL.*, WEBCONTROLTYPE.controltypetemplate, controltypeheader, controltypefooter FROM WEBFORM, WEBCONTROL, WEBCONTROLTYPE WHERE WEBCONTROL.controltype = WEBCONTROLTYPE.type AND WEBFORM.formtitle ='{webformid.Replace("'", "''")}' AND WEBFORM.webformid = WEBCONTROL.webformid AND WEBCONTROL.weblevelid <= {SOLVERELSessionCookie.GetLoginLevel()} ORDER BY ControlOrder"
            End If
            Dim Db As SOLVERELDatabase = SOLVERELHelperClass.GetConnection()
            Db.OpenConnection(False)
            Dim objSupplier As SOLVERELSupplier = Db.ExecuteSupply(strSql, True)
            ' Each row arrives as a parameter container and goes through the AddControl overload
            ' that converts it to a control.
            Do While objSupplier.Read
                objControl = objSupplier.GetCurrentRow
                AddControl(objControl)
            Loop
            Db.CloseConnection(True)
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a control from one row's parameters, then applies the same routing as the control
    ''' overload.
    ''' </summary>
    Public Sub AddControl(ParameterContainer As SolverelParameterContainer)
        Dim Control As New SOLVERELControl()
        Control.Parameters2Control(ParameterContainer)
        AddControl(Control)
    End Sub


    ''' <summary>
    ''' Does a linear case-insensitive scan of the stored controls and returns False on an empty
    ''' container.
    ''' </summary>
    Public Function FindKey(Name As String) As Boolean
        Dim blnFind As Boolean = False
        Dim ctl As SOLVERELControl

        For Each ctl In objCol
            If ctl.ControlName.ToUpper = Name.ToUpper Then
                blnFind = True
                Exit For
            End If

        Next
        Return blnFind
    End Function
    ''' <summary>
    ''' The index is 1-based, as in the Collection; an index outside 1..CollectionLength makes the
    ''' collection throw.
    ''' </summary>
    Public Function GetControl(index As Integer) As SOLVERELControl
        Dim ctlReturn As SOLVERELControl
        ctlReturn = objCol.Item(index)
        Return ctlReturn
    End Function
    ''' <summary>
    ''' When the name is absent this returns a new blank control, not Nothing, so a miss cannot be
    ''' told apart by a null check.
    ''' </summary>
    Public Function GetControl(Name As String) As SOLVERELControl
        Dim ctlReturn As SOLVERELControl = New SOLVERELControl
        Try
            If FindKey(Name) Then
                ctlReturn = objCol.Item(Name)
            End If
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
        Return ctlReturn
    End Function
    ''' <summary>
    ''' Returns False and changes nothing when no control has that name. For a CALENDARSLE control,
    ''' a value longer than five characters that parses as a date under the current culture is
    ''' stored as yyyy-MM-dd. Shorter or unparseable values go through NullIsEmpty unchanged
    ''' otherwise.
    ''' </summary>
    Public Function SetControlValue(Name As String, Value As String) As Boolean
        Dim blnReturn As Boolean = False
        If FindKey(Name) Then
            blnReturn = True
            Dim ctl As SOLVERELControl = objCol.Item(Name)
            Dim dat As DateTime
            If ctl.ControlType.ToUpper = "CALENDARSLE" AndAlso Len(Value) > 5 AndAlso DateTime.TryParse(Value, dat) Then
                ctl.ControlValue = dat.ToString("yyyy-MM-dd")
            Else
                ctl.ControlValue = SOLVERELHelperClass.NullIsEmpty(Value)
            End If

            UpdateControl(Name, ctl)
        End If
        Return blnReturn
    End Function
    ''' <summary>
    ''' Copies each item, 1-based, onto the control of the same name. Items with no matching control
    ''' are skipped because SetControlValue finds no key.
    ''' </summary>
    Public Sub ParameterContainer2ControlContainer(values As SolverelParameterContainer)

        For i As Short = 1 To values.GetItemCount
            SetControlValue(values.GetItemName(i), values.GetItemValue(values.GetItemName(i)))
        Next

    End Sub
    ''' <summary>
    ''' Calls each stored control in collection order.
    ''' </summary>
    Public Sub SetInitialValues()
        Dim ctl As SOLVERELControl

        For Each ctl In objCol
            ctl.SetInitialValue()

        Next
    End Sub
    Public Sub UpdateControl(Name As String, objNewControl As SOLVERELControl)
        For Each OldControl In objCol
            If OldControl.ControlName.ToUpper = Name.ToUpper Then
                OldControl = objNewControl
                Exit For
            End If
        Next
    End Sub
End Class

''' <summary>
''' Builds a form page from WEBFORM and WEBCONTROL rows. MakeForm loads the controls through
''' colControl, then VerwerkForminControls substitutes the passed values into their SQL, text and
''' hyperlinks, and Controls2HTML renders them. The command fields filled during loading drive
''' LoadSelectData2Control and ProcessEmail.
''' </summary>
Public Class FormFactory2018
    Private strTrefwoorden As String = ""
    Private strSamenvatting As String = ""
    Private strPaginaTitel As String = ""
    ''' <summary>
    ''' These fields are filled by SOLVERELControlContainer.AddControl from command-type rows; an
    ''' empty value means no such row was loaded.
    ''' </summary>
    Public InsertCommand As String = ""
    Public UpdateCommand As String = ""
    Public DeleteCommand As String = ""
    Public SelectCommand As String = ""
    Public SearchCommand As String = ""
    Public EmailTemplate As String = ""
    Public EmailCommand As String = ""
    ''' <summary>
    ''' Set by MakeForm to the container the caller passed in.
    ''' </summary>
    Public colPara As SolverelParameterContainer
    ''' <summary>
    ''' Created with Me as owner, so command rows loaded into it land in this instance's fields.
    ''' </summary>
    Public colControl As New SOLVERELControlContainer(Me)
    Public Sub AddTrefwoorden(strTrefwoord As String)
        ' Adds ", " only after the first entry; adding "a" and then "b" gives "a, b".
        strTrefwoorden &= IIf(strTrefwoorden.Length > 0, ", ", "") + strTrefwoord
    End Sub
    Public ReadOnly Property Trefwoorden
        Get
            Return strTrefwoorden
        End Get
    End Property
    Public Sub AddSamenvatting(Samenvatting As String)
        ' Replaces any earlier value.
        strSamenvatting = Samenvatting
    End Sub
    Public Sub AddPaginaTitel(strNaam As String, strTitel As String)
        ' Only the name PAGETITLE, in any case, counts. Repeated titles are appended without a
        ' separator.
        If strNaam.ToUpper = "PAGETITLE" Then strPaginaTitel += strTitel
    End Sub
    Public ReadOnly Property Samenvatting
        Get
            Return strSamenvatting
        End Get
    End Property
    Public ReadOnly Property PaginaTitel
        Get
            Return strPaginaTitel
        End Get
    End Property
    ''' <summary>
    ''' Reads the form and query string of HttpContext.Current, so it needs a live request.
    ''' </summary>
    Public Function MakeForm(strFormId As String) As String
        Return MakeForm(strFormId, SOLVERELHelperClass.VerwerkCollections(HttpContext.Current.Request.Form, HttpContext.Current.Request.QueryString, False))
    End Function
    Public Function ProcessCollections(Optional blnFormOnly As Boolean = False) As SolverelParameterContainer
        Return SOLVERELHelperClass.VerwerkCollections(HttpContext.Current.Request.Form, HttpContext.Current.Request.QueryString, blnFormOnly)
    End Function
    ''' <summary>
    ''' Returns "" on success, "Form data not found" when no WEBFORM row matches, or the exception
    ''' message on failure. A numeric id is matched against webformid; other text is matched against
    ''' webformcode or formtitle, and only the first row returned is used. The webformid of that row
    ''' drives control loading, so a lookup by code or title still ends in a numeric load.
    ''' </summary>
    Public Function MakeForm(WebFormId As String, ByRef colFormValues As SolverelParameterContainer) As String
        ' Gebruikt formvalues, deze worden via MakeFormControls aan de Controls toegevoegd
        Dim db As SOLVERELDatabase
        Dim objSupplier As SOLVERELSupplier
        Dim pc As SolverelParameterContainer
        Dim strError As String = ""
        Dim strSql As String

        Try
            Dim intWebformId As Integer
            If Integer.TryParse(WebFormId, intWebformId) Then
                strSql = $"SELECT * FROM WEBFORM WHERE webformid = {WebFormId} "
            Else
                strSql = $"SELECT * FROM WEBFORM WHERE webformcode = '{WebFormId.Replace("'", "''")}' Or formtitle = '{WebFormId.Replace("'", "''")}'"
            End If

            ' colPara keeps the caller's container, the one used for substitution below.
            colPara = colFormValues
            db = New SOLVERELDatabase()
            db.OpenConnection(False)
            objSupplier = db.ExecuteSupply(strSql, True)
            If objSupplier.Read Then
                pc = objSupplier.GetCurrentRow()
                MakeFormControls(pc.GetItemValue("webformid"), colPara)
            Else  ' No formdata
                strError = "Form data not found"
            End If
            db.CloseConnection(False)
            Return strError
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Works like MakeForm on the request values, with the content added as the "webpage" parameter
    ''' so control text can substitute it.
    ''' </summary>
    Public Function MakeContent(formid As String, content As String) As String
        Dim p As New SolverelParameterContainer
        p = SOLVERELHelperClass.VerwerkCollections(HttpContext.Current.Request.Form, HttpContext.Current.Request.QueryString, False)
        p.AddParameter("webpage", content, "String")
        Return MakeForm(formid, p)
    End Function
    ''' <summary>
    ''' The query template comes from the sql_validateforminput app setting, with #webformid#
    ''' replaced by the form id. The webcondition_sql text of each returned row is joined with
    ''' UNION, and ProcessSQL fills in values from colForm. Any row returned by the combined query
    ''' makes the result False. The result is True when there are no conditions or none of them
    ''' return rows, and False on any exception.
    ''' </summary>
    Private Function ValidateFormInput(strFormid As String, ByRef colForm As SolverelParameterContainer) As Boolean
        Dim blnReturn As Boolean = True
        Dim blnValidForm As Boolean = True

        Dim sql As String
        Dim strSql As String = ""
        Dim objPC As SolverelParameterContainer
        Dim db As SOLVERELDatabase = SOLVERELHelperClass.GetConnection()
        db.OpenConnection(False)
        Try

            sql = ConfigurationManager.AppSettings("sql_validateforminput")
            sql = sql.Replace("#webformid#", strFormid)
            Dim objSupplier As SOLVERELSupplier = db.ExecuteSupply(sql, True)
            Do While objSupplier.Read
                objPC = objSupplier.GetCurrentRow()
                If strSql.Length > 0 Then
                    strSql += " UNION "
                End If
                strSql += objPC.GetItemValue("webcondition_sql")
            Loop
            If strSql.Length > 0 Then
                strSql = SOLVERELHelperClass.ProcessSQL(strSql, colForm, False, False)
                objSupplier = db.ExecuteSupply(strSql, True)
                Do While objSupplier.Read
                    blnReturn = False
                    If blnValidForm Then
                        blnValidForm = False
                    End If
                    objPC = objSupplier.GetCurrentRow()

                Loop

            End If
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
            Return False
        End Try
        db.CloseConnection(False)
        Return blnReturn
    End Function
    ''' <summary>
    ''' When EmailCommand is set, this sends in "Email list" mode. When only EmailTemplate is set,
    ''' it sends in "Email form" mode. With neither, it returns "" without calling the email
    ''' factory.
    ''' </summary>
    Public Function ProcessEmail(objFormElements As SolverelParameterContainer) As String
        If EmailCommand.Length > 0 Then
            Return SolverelEmailFactory.AspxEmail.VerwerkEmail("Email list", EmailCommand, EmailTemplate, objFormElements)
        Else
            If EmailTemplate.Length > 0 Then
                Return SolverelEmailFactory.AspxEmail.VerwerkEmail("Email form", EmailCommand, EmailTemplate, objFormElements)
            Else
                Return ""
            End If
        End If
    End Function
    ''' <summary>
    ''' The order is required: the controls must exist before the passed values can be substituted
    ''' into them.
    ''' </summary>
    Public Sub MakeFormControls(webformid As String, colFormControls As SolverelParameterContainer)
        colControl.CreateControlContainer(webformid)
        VerwerkForminControls(colFormControls)

    End Sub
    ''' <summary>
    ''' Runs ProcessStatement over the SQL, text and hyperlink of each stored control, in 1-based
    ''' order, and writes the SQL back through SetControlSQL.
    ''' </summary>
    Public Sub VerwerkForminControls(colFormControls As SolverelParameterContainer)
        For i As Short = 1 To colControl.CollectionLength


            Dim ctl As SOLVERELControl = colControl.GetControl(i)

            Dim strsql As String = ctl.GetControlSQL()
            strsql = colFormControls.ProcessStatement(strsql, False)
            ctl.SetControlSQL(strsql)
            ctl.ControlText = colFormControls.ProcessStatement(ctl.ControlText, False)
            ctl.ControlHyperlink = colFormControls.ProcessStatement(ctl.ControlHyperlink, False)

            colControl.UpdateControl(ctl.ControlName, ctl)
        Next
    End Sub
    ''' <summary>
    ''' The default renders one two-column table row per control inside a striped table. Bootstrap
    ''' mode passes an empty template, header and footer and lets each control render itself with
    ''' the bootstrap flag.
    ''' </summary>
    Function Controls2HTML(Optional IsBootstrap As Boolean = False) As String
        If IsBootstrap = False Then
            Return Controls2HTML("<tr><td>#controllabel#</td><td>#control#</td></tr>", "<table class='table table-striped' >", "</table>", False)
        Else
            Return Controls2HTML("", "", "", True)
        End If
    End Function
    Function Controls2HTML(strTemplate As String, Optional strHeader As String = "", Optional strFooter As String = "", Optional isBootstrap As Boolean = False) As String
        Dim strBody As String = ""

        ' With no stored controls the body stays empty, and only the header and footer are
        ' returned.
        If colControl.CollectionLength > 0 Then
            For i As Short = 1 To colControl.CollectionLength
                strBody += colControl.GetControl(i).CreateControlHTML(strTemplate, isBootstrap)
            Next
        End If
        ' Empty Alt and Title attributes left by templates are removed. Each "||" becomes a single
        ' quote, so templates can write quotes as "||".
        strBody = strBody.Replace("Alt=""""", "")
        strBody = strBody.Replace("Title=""""", "")
        strBody = strBody.Replace("||", "'")
        '  Than wrap the supplied data in the supplied header and footer and output the html.
        Return strHeader + strBody + strFooter
    End Function
    ''' <summary>
    ''' Runs SelectCommand only when it is longer than five characters, after ProcessSQL adds the
    ''' request values. The columns of the first row are then copied onto the controls of the same
    ''' name. Returns True only when a row was found; errors are logged and give False.
    ''' </summary>
    Public Function LoadSelectData2Control() As Boolean
        Dim blnReturn As Boolean = False
        Dim pc As New SolverelParameterContainer ' Container which will be filled by geselecteerdegegevens
        Dim db As SOLVERELDatabase = Nothing
        Dim sqlstatement As String

        Try
            db = SOLVERELHelperClass.GetConnection()
            sqlstatement = SelectCommand

            If sqlstatement.Length > 5 Then
                sqlstatement = SOLVERELHelperClass.ProcessSQL(sqlstatement, False, False) ' Add Request.Form and Request.Querystring parameters
                db.OpenConnection(False)
                Dim objSupplier As SOLVERELSupplier = db.ExecuteSupply(sqlstatement, True)
                If objSupplier.Read Then
                    pc = objSupplier.GetCurrentRow()
                    objSupplier.CloseReader()
                    db.CloseConnection(True)
                    ' The connection is closed before the copy, and the Finally block closes it
                    ' again on every path.
                    colControl.ParameterContainer2ControlContainer(pc)
                    blnReturn = True
                End If
            End If
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        Finally
            If db IsNot Nothing Then db.CloseConnection(True)
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' An error in any control is logged. Controls handled before the error keep the values already
    ''' set.
    ''' </summary>
    Public Sub SetInitialValues()
        Try
            colControl.SetInitialValues()
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Boolean from ProcessSqlStatementArray for the statement and FormElements.
    ''' </summary>
    Public Function ProcessSourceCode(statement As String, FormElements As SolverelParameterContainer, Optional Formonly As Boolean = True) As Boolean
        Dim blnReturn As Boolean = False
        Dim strReturn As String = ""

        blnReturn = SOLVERELHelperClass.ProcessSqlStatementArray(statement, strReturn, FormElements)


        Return blnReturn
    End Function
    ''' <summary>
    ''' Checks every parameter name upper-cased. PAGETITLE goes to PaginaTitel, SAMENVATTING to
    ''' Samenvatting, and both TREFWOORDEN and BEZIENSWAARDIGHEID are appended to Trefwoorden.
    ''' </summary>
    Public Sub Control2Meta(objPC As SolverelParameterContainer)
        For Each objPa As SOLVERELParameter In objPC.PCCollection
            AddPaginaTitel(objPa.GetName, objPa.GetValue)
            If objPa.GetName.ToUpper = "SAMENVATTING" Then
                AddSamenvatting(objPa.GetValue)
            End If
            If objPa.GetName.ToUpper = "TREFWOORDEN" _
                        Or objPa.GetName.ToUpper = "BEZIENSWAARDIGHEID" Then
                AddTrefwoorden(objPa.GetValue)
            End If
        Next
    End Sub

End Class
End Namespace
