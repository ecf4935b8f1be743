Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the site on 127.0.0.1:8080 as a browser does: keeps cookies, signs in through the stand-in and posts the form back.
Public Class Browser
    ''' <summary>
    ''' The query ends at "OPIP=", so tests complete it with "OP…" or "IP…", as in Page &amp;
    ''' "OP&amp;DoCode=D001".
    ''' </summary>
    Public Const Page As String = "/EMR/ReferenceRequest.aspx?PT_NO=P0001&VisitNo=1001&VisitDate=01/12/2026&OPIP="
    ''' <summary>
    ''' Uses the same dd/MM/yyyy layout as the page's date boxes.
    ''' </summary>
    Public Shared ReadOnly Today As String = Date.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    Private ReadOnly client As HttpClient
    ''' <summary>
    ''' Html and Url hold the last response; Post and Form read them, so an Open must come before
    ''' the first Post.
    ''' </summary>
    Public Html As String
    Public Url As Uri

    ' A fresh database from the shipped emr.sql: the site makes it again on its next request.
    Public Sub New(Optional ByVal signIn As Boolean = True)
        ' File.Delete does nothing when the file is absent, so the first test run also starts
        ' clean.
        File.Delete(Database())
        ' One cookie container serves every request, which carries the session and sign-in cookies
        ' from one step to the next.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        If signIn Then
            ' The sign-in page is opened first because Post builds its fields and its target from
            ' the last Html.
            Open("/stubs/Login.aspx?ReturnUrl=%2fstubs%2fLogin.aspx")
            Post("", ("txtUserCode", "USER1"), ("txtHoCode", "H01"), ("btnSignIn", "Sign in"))
        End If
    End Sub

    Public Function Open(ByVal path As String) As String
        ' The site must already be listening on this address; nothing here starts it.
        Dim response As HttpResponseMessage = client.GetAsync("http://127.0.0.1:8080" & path).Result
        Return Read(response)
    End Function

    ' Posts the form back as __doPostBack(target) does, with every field as the page holds it and the changes given.
    Public Function Post(ByVal target As String, ParamArray changes() As (Name As String, Value As String)) As String
        ' Starting from the page's current fields means untouched controls post their shown
        ' values, as a browser would; changes applied later overwrite earlier ones with the same
        ' name.
        Dim fields As Dictionary(Of String, String) = Form()
        fields("__EVENTTARGET") = target
        For Each change In changes
            fields(change.Name) = change.Value
        Next
        ' Uses the first form's action, HTML-decoded so &amp; becomes &, and resolved against the
        ' current Url so relative actions work.
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Read(client.PostAsync(New Uri(Url, action), New FormUrlEncodedContent(fields)).Result)
    End Function

    ' Clicks an image button, e.g. "rptPreviousPresc$ctl01$btnEdit".
    Public Function Click(ByVal name As String, ParamArray changes() As (Name As String, Value As String)) As String
        ' Image buttons post name.x and name.y coordinates instead of a name=value pair, and
        ' __EVENTTARGET stays empty.
        Return Post("", changes.Concat({(name & ".x", "5"), (name & ".y", "5")}).ToArray())
    End Function

    Private Function Read(ByVal response As HttpResponseMessage) As String
        ' HttpClient follows redirects, so this is the final address; the sign-in test checks it
        ' to see where the user landed.
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        ' Any non-success status fails the test, with the page body as the message.
        Assert.True(response.IsSuccessStatusCode, Html)
        Return Html
    End Function

    ''' <summary>
    ''' Collects the fields a browser would submit. These are hidden and text inputs, checked radios
    ''' and checkboxes (using their value or "on"), each select's chosen option, and each textarea.
    ''' Disabled inputs and submit, image and password inputs are left out. A name that appears
    ''' again overwrites the earlier one.
    ''' </summary>
    Public Function Form() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim a As Dictionary(Of String, String) = Attributes(tag.Value)
            Dim type As String = If(a.ContainsKey("type"), a("type"), "text")
            If a.ContainsKey("name") AndAlso Not a.ContainsKey("disabled") AndAlso (type = "hidden" OrElse type = "text" OrElse ((type = "radio" OrElse type = "checkbox") AndAlso a.ContainsKey("checked"))) Then
                fields(a("name")) = If(a.ContainsKey("value"), a("value"), "on")
            End If
        Next
        For Each tag As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            ' The pattern expects selected="selected" before value, as ASP.NET renders it. Without
            ' a selected option, the first option is used; a select with no options gives "".
            ' Every select needs a name attribute, or the lookup below throws.
            Dim selected As Match = Regex.Match(tag.Groups(2).Value, "<option[^>]*selected=""selected""[^>]*value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(tag.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            fields(Attributes(tag.Groups(1).Value)("name")) = WebUtility.HtmlDecode(selected.Groups(1).Value)
        Next
        For Each tag As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Dim a As Dictionary(Of String, String) = Attributes(tag.Groups(1).Value)
            ' The first line break after the opening tag is dropped, as HTML parsers do.
            If a.ContainsKey("name") Then fields(a("name")) = WebUtility.HtmlDecode(tag.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)
        Next
        Return fields
    End Function

    Private Shared Function Attributes(ByVal tag As String) As Dictionary(Of String, String)
        Dim a As New Dictionary(Of String, String)
        ' Only quoted values are read: an unquoted one leaves the attribute with "". Bare
        ' attributes such as checked or disabled get "" too, and the first occurrence of a name
        ' wins.
        For Each m As Match In Regex.Matches(tag, "([\w\-\$:]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'))?")
            If Not a.ContainsKey(m.Groups(1).Value) Then a(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value)
        Next
        Return a
    End Function

    Public Shared Function Database() As String
        Dim folder As New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the test binaries until a folder holds src/App_Data; reaching the root
        ' without one makes folder Nothing and throws.
        Do Until Directory.Exists(Path.Combine(folder.FullName, "src", "App_Data"))
            folder = folder.Parent
        Loop
        Return Path.Combine(folder.FullName, "src", "App_Data", "emr.db")
    End Function

    ' Runs SQL on the site's database with the sqlite3 command, as a clerk or another screen would.
    Public Shared Function Sql(ByVal command As String) As String
        ' sqlite3 must be on the PATH. In its default output mode, columns are joined by "|",
        ' which the expected strings in the tests rely on; errors go to stderr and are not
        ' captured.
        Dim info As New ProcessStartInfo("sqlite3", {Database(), command}) With {.RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd().Trim()
            ' Stdout is read to the end before waiting, so a full pipe buffer cannot block the
            ' child process.
            p.WaitForExit()
            Return output
        End Using
    End Function
End Class
