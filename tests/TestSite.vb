Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace FenteRio
''' <summary>
''' A site folder with App_Data (the database from the shipped schema and TestData.sql), upload/ and
''' images/, and an HttpContext for one request to it, as ASP.NET gives a page.
''' </summary>
Public Class TestSite
    Public Shared ReadOnly Folder As String = CreateSite()

    Private Shared Function CreateSite() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "fenterio-" & Guid.NewGuid().ToString("N")) & "/"
        For Each strSub As String In {"App_Data", "upload", "images"}
            Directory.CreateDirectory(strFolder & strSub)
        Next
        ' As in the example site: the RTF reports read their templates from app_data/, a link to App_Data.
        Process.Start("ln", "-s App_Data " & strFolder & "app_data").WaitForExit()
        ' In a hosted context the settings come from the site's web.config, here the tests' App.config.
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        File.Copy(Path.Combine(strBin, "FenteRio.Tests.dll.config"), strFolder & "web.config")
        File.Copy(Path.Combine(strBin, "FenteRio.settings.config"), strFolder & "FenteRio.settings.config")
        With AppDomain.CurrentDomain
            .SetData(".appPath", strFolder)
            .SetData(".appVPath", "/")
            .SetData(".hostingVirtualPath", "/")
            .SetData(".hostingInstallDir", .BaseDirectory)
            .SetData(".appId", "fenterio")
            .SetData(".:!MonoAspNetHostedApp!:.", "yes")
            .SetData("DataDirectory", strFolder & "App_Data")
        End With
        Request()
        For Each strFile As String In {"FenteRio.schema.sql", "TestData.sql"}
            Dim strError As String = ASPControlFactory.ExecuteModifyService(File.ReadAllText(Path.Combine(strBin, strFile)))
            If strError <> "" Then Throw New Exception(strFile & ": " & strError)
        Next
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Directory.Delete(strFolder, True)
        Return strFolder
    End Function

    ''' <summary>
    ''' Starts a request with this query string, posted form (when given) and request cookies.
    ''' </summary>
    Public Shared Function Request(Optional strQuery As String = "", Optional strForm As String = Nothing, Optional colCookies As HttpCookie() = Nothing) As StringWriter
        Dim objWriter As New StringWriter
        HttpContext.Current = New HttpContext(New PostRequest("x.aspx", strQuery, objWriter, strForm))
        If colCookies IsNot Nothing Then
            For Each objCookie As HttpCookie In colCookies
                HttpContext.Current.Request.Cookies.Add(objCookie)
            Next
        End If
        Return objWriter
    End Function

    ''' <summary>
    ''' The cookie Gebruiker of a login at this level, as SOLVERELSessionCookie.SetLoginLevel stores it and
    ''' the browser sends its text back.
    ''' </summary>
    Public Shared Function LevelCookie(strLevel As String) As HttpCookie
        Request()
        SOLVERELSessionCookie.SetLoginLevel(strLevel)
        Return New HttpCookie("Gebruiker", HttpContext.Current.Response.Cookies("Gebruiker").Value)
    End Function

    ''' <summary>
    ''' Gives a setting of the library another value.
    ''' </summary>
    Public Shared Sub Setting(strName As String, strValue As String)
        Dim colSettings As NameValueCollection = ConfigurationManager.AppSettings
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(colSettings, False)
        colSettings(strName) = strValue
    End Sub

    Private Class PostRequest
        Inherits SimpleWorkerRequest
        Private arrBody As Byte()

        Public Sub New(strPage As String, strQuery As String, objWriter As TextWriter, strForm As String)
            MyBase.New(strPage, strQuery, objWriter)
            If strForm IsNot Nothing Then arrBody = Text.Encoding.UTF8.GetBytes(strForm)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(arrBody Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If arrBody Is Nothing Then Return MyBase.GetKnownRequestHeader(index)
            If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If index = HeaderContentLength Then Return arrBody.Length.ToString
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return arrBody
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class
End Class
End Namespace
