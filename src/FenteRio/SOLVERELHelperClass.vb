Imports System.IO
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Web
Namespace FenteRio
''' <summary>
''' Shared helpers used by the pages. They build a breadcrumb trail as HTML, write debug logs under
''' App_Data, look up login rows and merge the request's form and query string into a parameter
''' container. They also rewrite SQL text after its placeholders have been filled in.
''' </summary>
Public Class SOLVERELHelperClass
    ''' <summary>
    ''' Geef de breadcrum voor Module en ID
    ''' </summary>
    ''' <param name="strModule">DIAGRAM,ELEMENT,PACKAGE</param>
    Public Shared Function KruimelSpoor(ByVal strModule As String, ByVal strID As String, Optional ByVal blnUseStatus As Boolean = False) As String
        ' The breadcrumb fragments are collected here. Each fragment is a link or plain text
        ' followed by " | ", and they are appended root-first because the query below sorts by pos
        ' in descending order.
        Dim strKruimels As String = ""
        Dim objDB As SOLVERELDatabase = Nothing
        Dim strSQL As String = ""
        Dim objSupplier As SOLVERELSupplier
        Dim lngID As Long
        Try
            ' A value that does not parse as a Long returns an empty string before any SQL is
            ' built. The original string, not lngID, is then formatted into {0}, so only text that
            ' parsed as a Long reaches the query.
            If Not Long.TryParse(strID, lngID) Then
                Return ""
            End If
            ' The query is a UNION of nine SELECTs. Row pos 0 is the item itself, and pos n is the
            ' ancestor reached by following parent_id to package_id n times. A branch whose chain
            ' runs out returns no row, so an item three levels deep yields pos 0 to 3. Ancestors
            ' beyond pos 8 are not returned, and UNION drops identical rows.
            strSQL = String.Format("SELECT t_object.name, t_object.status, t_object.object_id as id, 0 as pos " _
                  & "FROM t_object WHERE t_object.object_id = {0} " _
                  & "UNION SELECT parent.name, parent.status, parent.package_id as id, 1 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id " _
                  & "UNION SELECT parent2.name, parent2.status, parent2.package_id as id, 2 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id AND parent.parent_id = parent2.package_id " _
                  & "UNION SELECT parent3.name, parent3.status, parent3.package_id as id, 3 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id " _
                  & "UNION SELECT parent4.name, parent4.status, parent4.package_id as id, 4 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 ,kb_packagestatus as parent4 WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  " _
                  & "AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id  AND parent3.parent_id = parent4.package_id " _
                  & "UNION SELECT parent5.name, parent5.status, parent5.package_id as id, 5 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 ,kb_packagestatus as parent4 ,kb_packagestatus as parent5 " _
                  & "WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  " _
                  & "AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id  AND parent3.parent_id = parent4.package_id  " _
                  & "AND parent4.parent_id = parent5.package_id  " _
                  & "UNION SELECT parent6.name, parent6.status, parent6.package_id as id, 6 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 ,kb_packagestatus as parent4 ,kb_packagestatus as parent5,kb_packagestatus as parent6 " _
                  & "WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  " _
                  & "AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id  AND parent3.parent_id = parent4.package_id  " _
                  & "AND parent4.parent_id = parent5.package_id  AND parent5.parent_id = parent6.package_id " _
                  & "UNION SELECT parent7.name, parent7.status, parent7.package_id as id, 7 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 ,kb_packagestatus as parent4 ,kb_packagestatus as parent5,kb_packagestatus as parent6 ,kb_packagestatus as parent7 " _
                  & "WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  " _
                  & "AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id  AND parent3.parent_id = parent4.package_id  " _
                  & "AND parent4.parent_id = parent5.package_id  AND parent5.parent_id = parent6.package_id AND parent6.parent_id = parent7.package_id " _
                  & "UNION SELECT parent8.name, parent8.status, parent8.package_id as id, 8 as pos  " _
                  & "FROM t_object  ,kb_packagestatus as parent ,kb_packagestatus as parent2 ,kb_packagestatus as parent3 ,kb_packagestatus as parent4 ,kb_packagestatus as parent5,kb_packagestatus as parent6 ,kb_packagestatus as parent7 ,kb_packagestatus as parent8 " _
                  & "WHERE t_object.object_id = {0} AND t_object.package_id = parent.package_id  " _
                  & "AND parent.parent_id = parent2.package_id AND parent2.parent_id = parent3.package_id  AND parent3.parent_id = parent4.package_id  " _
                  & "AND parent4.parent_id = parent5.package_id  AND parent5.parent_id = parent6.package_id AND parent6.parent_id = parent7.package_id " _
                  & "AND parent7.parent_id = parent8.package_id " _
                  & "ORDER BY pos desc", strID)
            ' Zet de objectid in de juiste package kolom
            Select Case strModule
                ' Every "object" substring becomes "diagram", so t_object and object_id turn into
                ' t_diagram and diagram_id throughout all nine branches.
                Case "DIAGRAM"
                    strSQL = strSQL.Replace("object", "diagram")
                Case "PACKAGE"
                    ' For a package, the starting row is the package itself, so pos 1 is its
                    ' parent. Any other module value, such as ELEMENT, keeps the t_object text
                    ' unchanged.
                    strSQL = strSQL.Replace("t_object", "kb_packagestatus").Replace("object_id", "package_id")
            End Select
            ' Contains is a substring test against the literal list. Values not found in it skip
            ' the query and return an empty string.
            If "DIAGRAM,ELEMENT,PACKAGE".Contains(strModule) Then
                If Not blnUseStatus Then
                    ' Outside status mode, the package table becomes t_package and every "status"
                    ' becomes "version", including the column alias. The Status column is then
                    ' absent, which matters only because it is read solely when blnUseStatus is
                    ' True.
                    strSQL = strSQL.Replace("kb_packagestatus", "t_package").Replace("status", "version")
                End If
                ' The connection string is read from the eap_connection app setting, not from the
                ' default connection used by GetConnection().
                objDB = GetConnection(ConfigurationManager.AppSettings("eap_connection"))
                objDB.OpenConnection(False)
                ' This is called before ExecuteSupply, the same way NaarParentPackage does it, so
                ' the result can be read through GetDataSet.
                objDB.SupplierIsDataSet()
                objSupplier = objDB.ExecuteSupply(strSQL, False)
                Dim ds As DataSet = objSupplier.GetDataSet
                If ds.Tables.Count = 1 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim strModuleName As String
                        ' Only the pos 0 row keeps the requested module; every ancestor links as a
                        ' package. Example: ELEMENT 42 in package 7, under package 3, gives links
                        ' for PACKAGE&id=3, then PACKAGE&id=7, then ELEMENT&id=42.
                        If dr("Pos") > 0 Then
                            strModuleName = "package"
                        Else
                            strModuleName = strModule
                        End If
                        ' The placeholders are {0} for the HTML-encoded name, {1} for the row id
                        ' and {2} for the module in upper case.
                        Dim strNieuweKruimel As String = String.Format("<a href='FrmDetail.aspx?module={2}&id={1}' >{0}</a> | ", HttpUtility.HtmlEncode(dr("Name").ToString), dr("id"), strModuleName.ToUpper)
                        If blnUseStatus Then
                            ' In status mode, any row whose status is not exactly "Approved" is
                            ' shown as plain encoded text with no link.
                            If dr("Status") <> "Approved" Then
                                strNieuweKruimel = HttpUtility.HtmlEncode(dr("Name").ToString) & " | "
                            End If
                        End If
                        ' A fragment identical to one already in the trail is skipped, so repeated
                        ' rows do not repeat in the output.
                        If Not strKruimels.Contains(strNieuweKruimel) Then
                            strKruimels &= strNieuweKruimel
                        End If
                    Next
                End If
                ' On success the connection is closed here with True. The Finally block then calls
                ' CloseConnection(False) again, as it does on every path where objDB was assigned.
                objDB.CloseConnection(True)
                ' The trail keeps its trailing " | " and is wrapped in a span carrying label
                ' classes.
                Return "<span class=""label label-primary"">" & strKruimels & "</span>"
            End If
            Return ""
        Catch ex As Exception
            ' Any exception is logged through Error2Log, and the caller receives an empty string
            ' instead of a partial trail.
            Error2Log(ex)
            Return ""
        Finally
            If objDB IsNot Nothing Then objDB.CloseConnection(False)
        End Try

    End Function
    ''' <summary>
    ''' Builds a "root &gt; ... &gt; name &gt; " text by prepending this package's name and then
    ''' recursing on its parent_id. The same database object is passed down, so every level runs on
    ''' the caller's connection.
    ''' </summary>
    Private Shared Sub NaarParentPackage(ByVal strID As String, ByRef KruimelSpoor As String, ByVal objDB As SOLVERELDatabase)
        Dim objSupplier As SOLVERELSupplier
        Dim strSQL As String
        Try
            strSQL = String.Format("SELECT t_package.name, parent.name as pname, t_package.parent_id " _
                            & "FROM T_package LEFT JOIN t_package as parent ON t_package.parent_id = parent.package_id " _
                            & "WHERE t_package.package_id = {0} ", strID)
            objDB.SupplierIsDataSet()
            objSupplier = objDB.ExecuteSupply(strSQL, True)
            Dim ds As DataSet = objSupplier.GetDataSet
            If ds.Tables.Count = 1 Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    KruimelSpoor = dr("Name").ToString & " > " & KruimelSpoor
                    ' Case Is > "0" is a string comparison, not a numeric one. "12" and "7"
                    ' recurse, while "0" and an empty value fall to Case Else.
                    Select Case dr("Parent_id").ToString
                        Case Is > "0"
                            NaarParentPackage(dr("Parent_id").ToString, KruimelSpoor, objDB)
                        Case Else
                            ' PName comes from the LEFT JOIN. When no parent row matches it is
                            ' DBNull, and ToString turns that into an empty string before " > " is
                            ' prepended.
                            KruimelSpoor = dr("PName").ToString & " > " & KruimelSpoor
                    End Select
                Next
            End If
        Catch ex As Exception
            ' Errors are only logged. KruimelSpoor keeps whatever was prepended before the
            ' failure.
            Error2Log(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Vervangt in de URL de speciale tekens
    ''' </summary>
    Public Shared Function ProcessUrl(ByVal strUrl As String) As String
        ' The two arrays are paired by index and must stay the same length. Example: "a@b<c"
        ' becomes "a*atb*ltc". Only the full CR+LF pair is replaced, so a lone CR or LF stays as
        ' it is.
        Dim arOldChar As String() = {"@", "<", ">", vbCrLf}
        Dim arNewChar As String() = {"*at", "*lt", "*gt", "*cr"}

        Dim i As Short = 0
        For i = 0 To arOldChar.Length - 1
            strUrl = strUrl.Replace(arOldChar(i), arNewChar(i))
        Next
        Return strUrl
    End Function
    Public Shared Function NullIsEmpty(ByVal waarde As String) As String
        ' Returns an empty string for Nothing or for "null" in any letter case; every other value
        ' comes back unchanged.
        If waarde Is Nothing OrElse waarde.ToUpper = "NULL" Then
            waarde = ""
        End If
        Return waarde
    End Function
    Public Shared Function IsDatum(ByVal strWaarde As String) As Boolean
        Dim datum As DateTime

        ' Parses with the current culture's rules, so whether a string counts as a date depends on
        ' the server's culture.
        Return DateTime.TryParse(strWaarde, datum)
    End Function
    Public Shared Function GetImageMap(ByVal blnFullPath As Boolean) As String
        Dim strImageMap As String

        ' Falls back to "images" when the imagemap setting is absent.
        strImageMap = ConfigurationManager.AppSettings("imagemap")
        If IsNothing(strImageMap) Then
            strImageMap = "images"
        End If
        If blnFullPath Then
            ' MapPath resolves the folder against the current request, so a full path needs
            ' HttpContext.Current to be available.
            strImageMap = HttpContext.Current.Server.MapPath(strImageMap)
        End If
        Return strImageMap
    End Function
    Public Shared Function MakeHtmlHeader() As String
        Return ""
    End Function
    Public Shared Sub SQL2Log(ByVal strComments As String, ByVal strError As String)
        Dim objWriter As StreamWriter
        Dim objStream As FileStream
        ' Logging happens only when ErrorDebug is exactly "SQL". Error2Log needs "Yes" and
        ' ProcessSqlStatementArray needs "Ja", so any single setting value turns on at most one of
        ' the three.
        If ConfigurationManager.AppSettings("ErrorDebug") = "SQL" Then
            Dim strLog As String = HttpContext.Current.Request.MapPath("App_Data") & "\SQL.log"
            If File.Exists(strLog) Then
                objStream = New FileStream(strLog, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Else
                objStream = New FileStream(strLog, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            End If
            objWriter = New StreamWriter(objStream)
            ' Each entry starts with a long-format timestamp and ends with a blank line, so
            ' entries stay separated in the shared file.
            objWriter.WriteLine(DateTime.Now.ToString("dddd, dd MMMM yyyy HH:mm:ss"))
            objWriter.WriteLine("SQL: " & strComments)
            objWriter.WriteLine("Error: " & strError)
            objWriter.WriteLine("User: ")
            objWriter.WriteLine("")
            ' The writer is closed before the stream so that its buffered lines reach the file.
            objWriter.Close()
            objStream.Close()
        End If

    End Sub
    Public Shared Sub Error2Log(ByVal strComments As String)
        Dim objFileStream As FileStream
        Dim objWriter As StreamWriter
        ' Logging happens only when ErrorDebug is exactly "Yes". Otherwise the call does nothing
        ' and nothing is opened.
        If ConfigurationManager.AppSettings("ErrorDebug") = "Yes" Then
            Dim strLog As String = HttpContext.Current.Request.MapPath("App_Data") & "\Error.log"
            If File.Exists(strLog) Then
                ' FileShare.ReadWrite lets other requests open the same log file while this entry
                ' is being written.
                objFileStream = New FileStream(strLog, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Else
                objFileStream = New FileStream(strLog, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            End If
            objWriter = New StreamWriter(objFileStream)
            objWriter.WriteLine(DateTime.Now.ToString("dddd, dd MMMM yyyy HH:mm:ss"))
            objWriter.WriteLine(strComments)
            objWriter.WriteLine("")
            objWriter.Close()
            objFileStream.Close()
        End If
    End Sub
    Public Shared Sub Error2Log(ByVal Ex As Exception)
        ' Exception.ToString includes the exception type, the message, any inner exceptions and
        ' the stack trace, so the log gets all of them.
        Error2Log(Ex.ToString)
    End Sub

    Public Shared Function MakeHtmlFooter(ByVal strHelp As String) As String
        Dim strHtml As String = ""
        ' The literal "NULL", in any letter case, yields an empty string. Any other value is
        ' inserted as-is between single quotes in the displayFormHelp call.
        If strHelp.ToUpper <> "NULL" Then
            strHtml = "<a href=""javascript:displayFormHelp('Help', '" & strHelp & "') "" >Help</a>"
        End If
        Return strHtml
    End Function
    ''' <summary>
    ''' Zoek de loginGegevens op
    ''' </summary>
    Public Shared Function GetLoginData(ByVal strLogin As String, ByVal strWachtwoord As String) As SolverelParameterContainer
        ' The SQL template comes from the sql_getlogindata setting and is expected to contain
        ' #loginname# and #password# placeholders.
        Dim strSQL As String = ConfigurationManager.AppSettings("sql_getlogindata")
        Return GetLoginData(strLogin, strWachtwoord, strSQL)
    End Function
    ''' <summary>
    ''' Zoek de loginGegevens op
    ''' </summary>
    Public Shared Function GetLoginData(ByVal strLogin As String, ByVal strWachtwoord As String, ByVal strSql As String) As SolverelParameterContainer
        Dim objDB As SOLVERELDatabase
        Dim objSupplier As SOLVERELSupplier
        Dim objPara As SolverelParameterContainer
        ' A password containing a space or "(" returns an empty container without touching the
        ' database. This is the same result as no matching row, so callers cannot tell the two
        ' apart.
        If strWachtwoord.IndexOf(" ") > -1 Or strWachtwoord.IndexOf("(") > -1 Then
            Return New SolverelParameterContainer
        End If
        ' Single quotes are doubled before substitution, so a value like it's is inserted as
        ' it''s.
        strSql = strSql.Replace("#loginname#", strLogin.Replace("'", "''"))
        strSql = strSql.Replace("#password#", strWachtwoord.Replace("'", "''"))
        ' This overload creates a fresh container, so the request's form and query values are also
        ' substituted into the SQL and stored in the session cookie.
        strSql = ProcessSql(strSql, False, False)

        objDB = GetConnection()
        objDB.OpenConnection(False)
        objSupplier = objDB.ExecuteSupply(strSql, True)
        ' Only the first row is used, and further matches are ignored.
        If objSupplier.Read Then
            objPara = objSupplier.GetCurrentRow
        Else
            objPara = New SolverelParameterContainer
        End If

        ' There is no Try block, so exceptions reach the caller directly.
        objDB.CloseConnection(True)
        Return objPara
    End Function

    ''' <summary>
    ''' Geef aan of het een shareware product is
    ''' </summary>
    ''' <returns>true of false</returns>
    Public Shared Function IsShareWare() As Boolean
        ' Compares the first five characters of the upper-cased Password setting with a fixed
        ' prefix. Left returns a shorter string whole, so a value under five characters never
        ' matches.
        Dim strPassword As String = ConfigurationManager.AppSettings("Password").ToUpper
        Return Left(strPassword, 5) = "BRTJE"
    End Function
    Public Shared Function GetConnection() As SOLVERELDatabase
        ' Uses the database object's default connection. The overload below takes an explicit
        ' connection string instead.
        Return New SOLVERELDatabase
    End Function
    Public Shared Function GetConnection(ByVal strCon As String) As SOLVERELDatabase
        Return New SOLVERELDatabase(strCon)
    End Function
    Public Shared Function HasTinyMCE() As Boolean
        ' Returns True when a tinyMCE folder exists at the path mapped for the current request.
        HasTinyMCE = Directory.Exists(HttpContext.Current.Server.MapPath("tinyMCE"))
    End Function
    ''' <summary>
    ''' Zet de Collections in een Parameter Container
    ''' </summary>
    Public Shared Function VerwerkCollections(ByRef colForm As NameValueCollection, ByVal colQueryString As NameValueCollection, Optional ByVal blnFormOnly As Boolean = False) As SolverelParameterContainer
        ' Form values are added first, then query-string values only for keys not already present,
        ' so the form wins on a clash. Example: form id=5 with query id=7 gives id=5. All keys are
        ' stored in lower case.
        Dim i As Integer
        Dim strWaarde As String
        Dim colPara As New SolverelParameterContainer
        Try
            If Not IsNothing(colForm) Then
                For i = 0 To colForm.Count - 1
                    ' Values posted without a name have a Nothing key and are skipped, because
                    ' their key cannot be lowercased.
                    If colForm.GetKey(i) Is Nothing Then Continue For
                    strWaarde = CollectionElement2Value(colForm, i, SOLVERELSessionCookie.GetLoginLevel)
                    colPara.AddParameter(colForm.GetKey(i).ToLower, strWaarde, "USUAL")
                Next
            End If
            ' When blnFormOnly is True, the query string is ignored entirely.
            If Not blnFormOnly And Not IsNothing(colQueryString) Then
                For i = 0 To colQueryString.Count - 1
                    If colQueryString.GetKey(i) Is Nothing Then Continue For
                    strWaarde = CollectionElement2Value(colQueryString, i, SOLVERELSessionCookie.GetLoginLevel)
                    If Not colPara.FindKey(colQueryString.GetKey(i).ToLower) Then
                        colPara.AddParameter(colQueryString.GetKey(i).ToLower, strWaarde, "USUAL")
                    End If

                Next

            End If
        Catch ex As Exception
            ' After an error, the container is still returned with whatever had been added before
            ' the failure.
            Error2Log(ex)

        End Try

        Return colPara
    End Function
    ''' <summary>
    ''' Zet een element in een Collection in een waarde, dit kan een meervoudige
    ''' waarde zijn, deze wordt gescheiden door een komma
    ''' </summary>
    Public Shared Function CollectionElement2Value(ByVal col As NameValueCollection, ByVal intTeller As Integer, ByVal level As String) As String
        ' Several values under one key are joined with commas. Example: ?a=1&a=2 gives "1,2". An
        ' exception is logged and makes the function return Nothing.
        Dim strCollection As String = ""
        Try
            Dim intAantal As Integer = col.GetValues(intTeller).Length
            ' A key with zero values yields "0" rather than an empty string.
            If intAantal = 0 Then
                strCollection = "0"
            Else
                strCollection = ""
                Dim j As Integer
                For j = 0 To intAantal - 1
                    If strCollection.Length > 0 Then
                        strCollection &= ","
                    End If
                    strCollection &= col.GetValues(intTeller)(j)
                Next
                If Convert.ToInt16(level) > 9 Then
                End If
            End If
            Return strCollection
        Catch ex As Exception
            Error2Log(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Geef aan of het form het element heeft
    ''' </summary>
    Public Shared Function FormHeeftElement(ByVal strNaam As String) As Boolean
        Dim strTekst As String
        FormHeeftElement = False
        ' The comparison is case-insensitive through ToUpper, so "Naam" matches a posted "NAAM".
        ' The function stays False when the key is not found.
        For Each strTekst In HttpContext.Current.Request.Form.Keys
            If strTekst.ToUpper = strNaam.ToUpper Then
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Verwerk een sql-statement in een array voor het eventueel meervoudig
    ''' verwerken van de sql-statements
    ''' </summary>
    Public Shared Function ProcessSqlStatementArray(ByVal strSql As String, ByRef strMessage As String, ByVal colPara As SolverelParameterContainer) As Boolean
        Dim arStatement As Array
        Dim strStatement As String
        Dim blnResult As Boolean = False
        Dim objDB As SOLVERELDatabase
        objDB = GetConnection()
        Try
            ' The command processor turns the text into an array of statements using colPara. Each
            ' non-empty statement runs in its own open and close cycle.
            arStatement = SOLVERELConditionCommand.ProcessCommand(strSql, colPara)
            blnResult = True
            For Each strStatement In arStatement
                ' Once one statement returns False, blnResult stays False, and the remaining
                ' statements are skipped but not executed. Empty statements are always skipped.
                If blnResult And strStatement.Length > 0 Then
                    ' When ErrorDebug is "Ja", each statement is also written into the HTTP
                    ' response before it runs.
                    If ConfigurationManager.AppSettings("ErrorDebug") = "Ja" Then
                        HttpContext.Current.Response.Write(strStatement)
                    End If
                    objDB.OpenConnection(True)
                    'Voer de SQL-statements uit
                    blnResult = blnResult And objDB.ExecuteModify(strStatement, colPara)
                    objDB.CloseConnection(True)
                End If
            Next

        Catch ex As Exception
            ' On an exception, the caller receives a message through strMessage and False as the
            ' result.
            strMessage = "Fout in verwerken van de routine " & ex.Message
            Error2Log(ex)
            blnResult = False
        Finally
            ' The Finally block always closes again with False, even after the per-statement close
            ' above.
            objDB.CloseConnection(False)
        End Try

        Return blnResult
    End Function
    ''' <summary>
    ''' Kies de tekst in de gewenste taal login naderhand
    ''' </summary>
    Public Shared Function ProcessLanguage(ByVal strText As String) As String
        Dim arWaarden As String()
        ' Example: "Naam!!Name" splits on single "!" into "Naam", "" and "Name". EN returns the
        ' last piece, "Name", and every other language returns the first, "Naam". Text without
        ' "!!" is returned unchanged.
        If strText.Contains("!!") Then
            arWaarden = strText.Split("!"c)
            If SOLVERELSessionCookie.GetLanguage() = "EN" Then
                Return arWaarden(arWaarden.Length - 1)
            Else
                Return arWaarden(0)
            End If
        Else
            Return strText
        End If
    End Function
    ''' <summary>
    ''' Verwerk de SQl-statement
    ''' </summary>
    Public Shared Function ProcessSQL(ByVal strSql As String, ByRef colPara As SolverelParameterContainer, Optional ByVal blnFormOnly As Boolean = False, Optional ByVal blnForUpdate As Boolean = False) As String

        ' An empty container is filled from the current request's Form and QueryString. Because
        ' colPara is ByRef, the caller sees the filled container afterward.
        If colPara.GetItemCount = 0 Then
            colPara = VerwerkCollections(HttpContext.Current.Request.Form, HttpContext.Current.Request.QueryString, blnFormOnly)
        End If
        strSql = colPara.ProcessStatement(strSql, blnForUpdate)
        ' The parameters are stored in the session cookie before the text rewrites below run.
        SOLVERELSessionCookie.SetParameters(colPara, True)
        ' The rewrites run after parameter substitution, so they also act on substituted values,
        ' not only on the template text.
        strSql = strSql.Replace("@@", "#")
        ' Order matters here. A quoted '-9999' first becomes 'NULL' and is then unquoted to NULL
        ' by the 'NULL' replacement further down.
        strSql = strSql.Replace("-9999", "NULL")
        ' Only the all-lower and all-upper spellings are listed, so mixed case such as Is_More
        ' stays unchanged.
        strSql = strSql.Replace("is_more", ">=")
        strSql = strSql.Replace("IS_MORE", ">=")
        strSql = strSql.Replace("is_less", "<=")
        strSql = strSql.Replace("IS_LESS", "<=")
        strSql = strSql.Replace("ismore", ">=")
        strSql = strSql.Replace("isless", "<=")
        strSql = strSql.Replace("'NULL'", "NULL")
        strSql = strSql.Replace("""NULL""", "NULL")
        ' A %null% pattern becomes %%, which makes a LIKE match any value.
        strSql = strSql.Replace("%null%", "%%")
        strSql = strSql.Replace("dbo_", "")
        ' The session cookie applies its own rewriting last, to the fully substituted text.
        strSql = SOLVERELSessionCookie.ProcessSql(strSql)

        Return strSql
    End Function
    Public Shared Function ProcessSQL(ByVal strSql As String, Optional ByVal blnFormOnly As Boolean = False, Optional ByVal blnForUpdate As Boolean = False) As String
        ' A fresh empty container always makes the main overload read the current request's
        ' collections.
        Dim colPara As New SolverelParameterContainer
        Return ProcessSQL(strSql, colPara, blnFormOnly, blnForUpdate)
    End Function
End Class
End Namespace
