Imports System.Web
Imports System.Configuration
Imports System.Collections.Specialized

Namespace FenteRio
Public Class SOLVERELSessionCookie

    ''' <summary>
    ''' strLevels and strStorages are parallel lists: position i in one matches position i in the
    ''' other, so both must keep the same length and order.
    ''' </summary>
    Private Const strLevels As String = "1,2,3,4,5,6,7,8,9,10,11,12"
    Private Const strStorages As String = "GKL,X2W,M47,G64,H4Z,JHZ,GZ@,KMQ,DF1,TGZ,HKT,)GZ"
    ''' <summary>
    ''' Level "3" gives the third entry of strStorages. An unknown level gives the first entry, the
    ''' same code as level "1".
    ''' </summary>
    Protected Shared Function ConvertLevel2Storage(strLevel As String) As String
        Dim arrLevels() As String = strLevels.Split(",")
        Dim arrStorages() As String = strStorages.Split(",")
        For i As Int16 = 0 To arrLevels.Length - 1
            If arrLevels(i) = strLevel Then
                Return arrStorages(i)
            End If
        Next
        Return arrStorages(0)
    End Function
    ''' <summary>
    ''' This is the reverse lookup of ConvertLevel2Storage. An unknown code gives level "1".
    ''' </summary>
    Protected Shared Function ConvertStorage2Level(strStorage As String) As String
        Dim arrLevels() As String = strLevels.Split(",")
        Dim arrStorages() As String = strStorages.Split(",")
        For i As Int16 = 0 To arrStorages.Length - 1
            If arrStorages(i) = strStorage Then
                Return arrLevels(i)
            End If
        Next
        Return arrLevels(0)
    End Function
    ''' <summary>
    ''' Met de instelling UseSessionForWebLevel op Y staan niveau en naam in de sessie, anders in cookie Gebruiker.
    ''' </summary>
    Private Shared Function UseSessionForWebLevel() As Boolean
        ' ToUpper is called on the setting directly, so the setting must be present. Any value
        ' other than y/Y means the cookie is used.
        Return ConfigurationManager.AppSettings("UseSessionForWebLevel").ToUpper = "Y"
    End Function
    ''' <summary>
    ''' De code van het niveau en de naam in de cookie, met de machine key van de site beschermd in weblevelcheck:
    ''' alleen de server maakt een weblevelcheck die past.
    ''' </summary>
    Private Shared Function CookieLogin(objCookie As HttpCookie) As String
        ' The signed text is the stored level code and the name joined by "|". Changing either
        ' value in the cookie afterwards makes CookieIsProtected fail.
        Return objCookie.Values("weblevelid") & "|" & objCookie.Values("loginname")
    End Function
    Private Shared Sub ProtectCookie(objCookie As HttpCookie)
        ' The purpose string "weblevelid" must match the one passed to Unprotect. UrlTokenEncode
        ' turns the protected bytes into text a cookie can carry.
        objCookie.Values("weblevelcheck") = HttpServerUtility.UrlTokenEncode(System.Web.Security.MachineKey.Protect(Text.Encoding.UTF8.GetBytes(CookieLogin(objCookie)), "weblevelid"))
    End Sub
    Private Shared Function CookieIsProtected(objCookie As HttpCookie) As Boolean
        ' A missing, altered or foreign check value makes decoding or Unprotect throw, or gives a
        ' different text. Every such case returns False.
        Try
            Return Text.Encoding.UTF8.GetString(System.Web.Security.MachineKey.Unprotect(HttpServerUtility.UrlTokenDecode(objCookie.Values("weblevelcheck")), "weblevelid")) = CookieLogin(objCookie)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Laat de browser ook de cookies van de request vergeten: ze komen verlopen terug. Met UseSessionForWebLevel op Y
    ''' vergeet ook de sessie niveau en naam.
    ''' </summary>
    Public Shared Sub ClearCookies()
        If UseSessionForWebLevel() Then
            HttpContext.Current.Session.Remove("weblevelid")
            HttpContext.Current.Session.Remove("loginname")
        End If
        ' Clearing first drops cookies queued earlier in this response. Each cookie the request
        ' sent is then added back with yesterday's expiry.
        HttpContext.Current.Response.Cookies.Clear()
        For Each strName As String In HttpContext.Current.Request.Cookies.AllKeys
            HttpContext.Current.Response.Cookies.Add(New HttpCookie(strName) With {.Expires = DateTime.Now.AddDays(-1)})
        Next
    End Sub

    ''' <summary>
    ''' In cookie mode, ProtectCookie runs after weblevelid is set, so the check covers the values
    ''' present at that moment. This overload keeps the cookie 5 days; the overload with a name
    ''' keeps it 500.
    ''' </summary>
    Public Shared Sub SetLoginLevel(ByVal strLevel As String)
        If UseSessionForWebLevel() Then
            HttpContext.Current.Session("weblevelid") = strLevel
        Else
            Dim objCookie As HttpCookie
            objCookie = HttpContext.Current.Response.Cookies("Gebruiker")
            objCookie.Values("weblevelid") = ConvertLevel2Storage(strLevel)
            ProtectCookie(objCookie)
            objCookie.Expires = DateTime.Now.AddDays(5)
            HttpContext.Current.Response.Cookies.Add(objCookie)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the one-argument overload, but the name is stored as well and is part of the
    ''' signed text.
    ''' </summary>
    Public Shared Sub SetLoginLevel(ByVal strLevel As String, ByVal strNaam As String)
        If UseSessionForWebLevel() Then
            HttpContext.Current.Session("weblevelid") = strLevel
            HttpContext.Current.Session("loginname") = strNaam
        Else
            Dim objCookie As HttpCookie
            objCookie = HttpContext.Current.Response.Cookies("Gebruiker")
            objCookie.Values("weblevelid") = ConvertLevel2Storage(strLevel)
            objCookie.Values("loginname") = strNaam
            ProtectCookie(objCookie)
            objCookie.Expires = DateTime.Now.AddDays(500)
            HttpContext.Current.Response.Cookies.Add(objCookie)
        End If
    End Sub
    ''' <summary>
    ''' Copies every parameter into the Gebruiker cookie. With blnStatic the values go to the
    ''' Controls cookie, and only names found in static_controls are copied.
    ''' </summary>
    Public Shared Sub SetParameters(colPara As SolverelParameterContainer, Optional ByVal blnStatic As Boolean = False)
        Dim objCookie As HttpCookie
        Dim i As Int32
        Dim strNaam As String
        Dim strControls As String = ConfigurationManager.AppSettings("static_controls")
        Dim strCookieName As String = "Gebruiker"
        'Static controls inplaatsen => welke controls worden bewaard
        If strControls Is Nothing Then strControls = " "
        If blnStatic Then strCookieName = "Controls"

        objCookie = HttpContext.Current.Response.Cookies(strCookieName)
        Dim iEnd As Int32 = colPara.GetItemCount


        For i = 1 To iEnd
            strNaam = colPara.GetItemName(i)
            ' IndexOf is a substring test, so name "id" matches a setting listing "userid".
            If Not blnStatic Or (blnStatic And strControls.IndexOf(strNaam) > -1) Then
                ' weblevelid is never written here, so the stored code stays as SetLoginLevel
                ' wrote and signed it.
                If strNaam.ToUpper <> "WEBLEVELID" Then
                    objCookie.Values(colPara.GetItemName(i)) = colPara.GetItemValue(colPara.GetItemName(i))
                End If
            End If

        Next
        objCookie.Expires = DateTime.Now.AddDays(365)

        HttpContext.Current.Response.Cookies.Add(objCookie)
    End Sub

    ''' <summary>
    ''' Doubling quotes keeps a value inside its SQL string literal. Nothing passes through
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlValue(strValue As String) As String
        If strValue Is Nothing Then Return strValue
        Return strValue.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Een waarde uit een cookie komt als SQL-tekst in de statement: binnen quotes met de quotes verdubbeld, daarbuiten
    ''' tussen quotes, behalve een getal of een lijst van getallen (voor IN (...)), die blijft zoals hij is.
    ''' </summary>
    Private Shared Function ReplaceSqlText(strSql As String, strPlaceholder As String, strValue As String) As String
        Dim strText As String = EscapeSqlValue(If(strValue, ""))
        ' Numbers and comma lists of numbers such as "1,2,3" stay bare so they can fill IN (...).
        ' Anything else, including an empty value, gets quotes: "" becomes ''.
        Dim strOutside As String = If(Text.RegularExpressions.Regex.IsMatch(strText, "^-?\d+(\.\d+)?(,-?\d+(\.\d+)?)*$"), strText, "'" & strText & "'")
        ' The quotes before each match are counted. For "a = '#x#' AND b = #x#" with value O'Neil,
        ' one quote precedes the first match, giving 2 pieces (even), so it is inside and gets
        ' O''Neil. Two quotes precede the second match, giving 3 pieces, so it gets 'O''Neil'.
        Return Text.RegularExpressions.Regex.Replace(strSql, Text.RegularExpressions.Regex.Escape(strPlaceholder),
            Function(objMatch) If(strSql.Substring(0, objMatch.Index).Split("'"c).Length Mod 2 = 0, strText, strOutside))
    End Function

    ''' <summary>
    ''' Fills #name# placeholders in order: the level, the keys of the Gebruiker cookie, then those
    ''' of the Controls cookie, then language and login name. A placeholder is gone once filled, so
    ''' an earlier source wins for a shared name.
    ''' </summary>
    Public Shared Function ProcessSql(strSql As String) As String
        Dim objCookie As HttpCookie
        Dim arrCookieNames() As String = {"Gebruiker", "Controls"}
        ' The cookie holds the level's code under weblevelid: the level itself goes first.
        strSql = strSql.Replace("#weblevelid#", EscapeSqlValue(SOLVERELSessionCookie.GetLoginLevel))
        For Each cookieName As String In arrCookieNames
            objCookie = HttpContext.Current.Request.Cookies(cookieName)
            If Not IsNothing(objCookie) Then
                If objCookie.HasKeys Then
                    Dim objCollection As New NameValueCollection(objCookie.Values)
                    Dim arrKeys() As String = objCollection.AllKeys
                    Dim arrValues() As String
                    For Each strKey As String In arrKeys
                        arrValues = objCollection.GetValues(strKey)
                        ' Keys are lowercased, so placeholders in the SQL must be lowercase. Only
                        ' the first value of a repeated key is used.
                        strSql = ReplaceSqlText(strSql, "#" & strKey.ToLower & "#", arrValues(0))
                    Next
                End If
            End If
        Next
        ' These only fill placeholders that no cookie key has already filled.
        strSql = ReplaceSqlText(strSql, "#language#", SOLVERELSessionCookie.GetLanguage)
        strSql = ReplaceSqlText(strSql, "#loginname#", SOLVERELSessionCookie.GetLoginName)

        Return strSql
    End Function
    ''' <summary>
    ''' Falls back to "1". A cookie level is only read when its check matches. Any exception is
    ''' swallowed and also ends at "1".
    ''' </summary>
    Public Shared Function GetLoginLevel() As String
        Dim strWaarde As String = "1"
        Try
            Dim oCookie As HttpCookie = HttpContext.Current.Request.Cookies("gebruiker")
            If UseSessionForWebLevel() Then
                strWaarde = HttpContext.Current.Session("weblevelid")
            ElseIf oCookie IsNot Nothing AndAlso CookieIsProtected(oCookie) Then
                strWaarde = ConvertStorage2Level(oCookie.Values("weblevelid"))
            End If
        Catch ex As Exception
        End Try

        ' IsNumeric returns False for Nothing, so the non-short-circuit Or does not throw here.
        If strWaarde Is Nothing Or Not IsNumeric(strWaarde) Then strWaarde = "1"
        Return strWaarde
    End Function
    ''' <summary>
    ''' Defaults to "1", and errors are logged. Unlike GetLoginLevel, a missing session value comes
    ''' back as Nothing.
    ''' </summary>
    Public Shared Function GetLoginName() As String
        Dim strName As String = "1"
        Try
            Dim oCookie As HttpCookie = HttpContext.Current.Request.Cookies("gebruiker")
            If UseSessionForWebLevel() Then
                strName = HttpContext.Current.Session("loginname")
            ElseIf oCookie IsNot Nothing AndAlso CookieIsProtected(oCookie) Then
                strName = oCookie.Values("loginname")
            End If
        Catch ex As Exception
            SOLVERELHelperClass.Error2Log(ex)
        End Try

        Return strName
    End Function
    Public Shared Sub SetLanguage(ByVal strLanguage As String)
        Dim objCookie As HttpCookie
        objCookie = HttpContext.Current.Response.Cookies("Taal")
        objCookie.Values("language") = strLanguage
        objCookie.Expires = DateTime.Now.AddDays(365)
        HttpContext.Current.Response.Cookies.Add(objCookie)
    End Sub

    ''' <summary>
    ''' Returns "NL" when the Taal cookie or its language value is missing.
    ''' </summary>
    Public Shared Function GetLanguage() As String
        Dim strWaarde As String = "NL"
        Dim oCookie As HttpCookie = HttpContext.Current.Request.Cookies("Taal")
        If oCookie IsNot Nothing Then
            strWaarde = oCookie.Values("language")
        End If
        If strWaarde Is Nothing Then strWaarde = "NL"
        Return strWaarde
    End Function
    ''' <summary>
    ''' Reads the Gebruiker cookie without checking weblevelcheck. A missing cookie or key gives "".
    ''' </summary>
    Public Shared Function GetCookieValue(ByVal strNaam As String) As String
        Dim strWaarde As String = ""
        Dim oCookie As HttpCookie = HttpContext.Current.Request.Cookies("gebruiker")
        If oCookie IsNot Nothing Then
            strWaarde = oCookie.Values(strNaam)
        End If
        If strWaarde Is Nothing Then strWaarde = ""
        Return strWaarde
    End Function
    ''' <summary>
    ''' Every key is lowercased and added with type "C", including the stored level code and
    ''' weblevelcheck, which are not converted.
    ''' </summary>
    Public Shared Function GetCurrentCookiesAsParameters() As SolverelParameterContainer
        Dim objCookie As HttpCookie
        Dim objDLC As New SolverelParameterContainer


        objCookie = HttpContext.Current.Request.Cookies("Gebruiker")

        If Not IsNothing(objCookie) Then
            If objCookie.HasKeys Then
                Dim objCollection As New NameValueCollection(objCookie.Values)
                Dim arrKeys() As String = objCollection.AllKeys
                Dim arrValues() As String
                For Each strKey As String In arrKeys
                    arrValues = objCollection.GetValues(strKey)
                    objDLC.AddParameter(strKey.ToLower, arrValues(0), "C")
                Next
            End If
        End If
        Return objDLC
    End Function

End Class
End Namespace
