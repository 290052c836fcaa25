'
' The jobs of UserLanguageadd.aspx, used as a browser uses them: cookies kept, the form posted as the markup posts it
'
Public Class UserLanguageaddTests

    ''' <summary>
    ''' The value of APP_URL is joined directly to the page name, so it must end with a slash for
    ''' the request path to be valid.
    ''' </summary>
    Private Shared ReadOnly PageUrl As String = Environment.GetEnvironmentVariable("APP_URL") & "UserLanguageadd.aspx"

    ' SQL on the program's data (the stand-in's SQLite file), values as @p0, @p1, ...; the first value of the result
    Private Shared Function Db(ByVal Sql As String, ParamArray Values() As Object) As Object
        ' Each call opens and disposes of its own connection, so a row written here is committed
        ' before the page under test reads the same file.
        Using Conn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("DATA_FILE"))
            Conn.Open()
            Dim Cmd As SqliteCommand = Conn.CreateCommand()
            Cmd.CommandText = Sql
            For i As Integer = 0 To Values.Length - 1
                ' Parameter names follow argument positions. A value used twice in the SQL, as @p0
                ' is in NewUser, is bound once.
                Cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            ' With a RETURNING clause this yields the new row's key. Callers assign the returned
            ' Object to Long, Integer or DateTime by implicit conversion.
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ' A browser with the remembered-login cookie
    Private Shared Function NewBrowser(ByVal UserName As String, ByVal Password As String) As HttpClient
        Dim Cookies As New CookieContainer()
        ' The page signs the user in from this cookie, as AutoLogin shows. GUID names and "pw"
        ' contain no characters that would need escaping inside the cookie value.
        Cookies.Add(New Uri(PageUrl), New Cookie("Travel_System_Centralized", "Username=" & UserName & "&Password=" & Password))
        ' Redirects are not followed, so tests can see the 302 status and its Location header. The
        ' container also keeps session cookies between calls on the same browser.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
    End Function

    ' A user of the level (-1: administrator), with a browser that signs the user in
    Private Shared Function NewUser(ByVal Level As Integer) As (ID As Long, Name As String, Browser As HttpClient)
        ' Format "N" gives 32 hex digits, so every test gets its own user name and tests sharing
        ' one data file do not collide.
        Dim Name As String = Guid.NewGuid().ToString("N")
        Dim ID As Long = Db("INSERT INTO Users (FullName, UserName, Password, UserLevel) VALUES (@p0, @p0, 'pw', @p1) RETURNING UserID", Name, Level)
        Return (ID, Name, NewBrowser(Name, "pw"))
    End Function

    ' A user level with the permission on UserLanguage
    Private Shared Function NewLevel(ByVal Permission As Integer) As Integer
        ' The new level ID is the highest existing one plus one: with levels 1 and 2 present it is
        ' 3, and on an empty table it is 1. The permission is stored for the table name
        ' 'UserLanguage'.
        Return Db("INSERT INTO UserLevelPermissions SELECT COALESCE(MAX(UserLevelID), 0) + 1, 'UserLanguage', @p0 FROM UserLevelPermissions RETURNING UserLevelID", Permission)
    End Function

    Private Shared Function NewCompany() As Long
        Return Db("INSERT INTO Company (Name_Unused) VALUES ('Test company') RETURNING CompanyID")
    End Function

    Private Shared Function NewRow(ByVal Company As Long, ByVal User As Long) As Long
        ' Every seeded row has LanguageCode 'fr' and leaves UserID_Add unset; the Add test relies
        ' on that to show the copied row was not rewritten.
        Return Db("INSERT INTO UserLanguage (CompanyID, LanguageCode, UserID) VALUES (@p0, 'fr', @p1) RETURNING UserLanguageID", Company, User)
    End Function

    Private Shared Function GetPage(ByVal Browser As HttpClient, Optional ByVal Query As String = "") As HttpResponseMessage
        ' .Result blocks until the response arrives, so each test runs its requests strictly in
        ' order.
        Return Browser.GetAsync(PageUrl & Query).Result
    End Function

    ' Post the add form (a_add=A and the fields, URL-encoded)
    Private Shared Function Post(ByVal Browser As HttpClient, ByVal Fields As String) As HttpResponseMessage
        ' Fields must already be URL-encoded; for example, "1%20OR%201%3D1" reaches the page as "1
        ' OR 1=1".
        Return Browser.PostAsync(PageUrl, New StringContent("a_add=A&" & Fields, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result
    End Function

    Private Shared Function Html(ByVal Response As HttpResponseMessage) As String
        ' Checking for 200 first makes an unexpected redirect fail here instead of returning an
        ' empty page body.
        Assert.Equal(HttpStatusCode.OK, Response.StatusCode)
        Return Response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Sub AssertRedirect(ByVal Page As String, ByVal Response As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.Found, Response.StatusCode)
        ' OriginalString is compared, so the page must send a root-relative path such as
        ' "/login.aspx", not an absolute URL.
        Assert.Equal("/" & Page, Response.Headers.Location.OriginalString)
    End Sub

    Private Shared Function Selected(ByVal Value As Long) As String
        ' This matches only when the page writes the value attribute immediately followed by
        ' "selected", with no other attributes in between.
        Return "<option value=""" & Value & """ selected>"
    End Function

    <Fact>
    Public Sub SignInGate_VisitorWithoutSessionGoesToLogin()
        ' The client carries no cookie at all, so it has neither a session nor a remembered login.
        AssertRedirect("login.aspx", GetPage(New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})))
    End Sub

    <Fact>
    Public Sub AutoLogin_SignsInFromCookie_WrongPasswordGoesToLogin()
        Dim User = NewUser(-1)
        Assert.Contains("name=""x_LanguageCode""", Html(GetPage(User.Browser)))
        AssertRedirect("login.aspx", GetPage(NewBrowser(User.Name, "wrong")))
    End Sub

    <Fact>
    Public Sub PermissionGate_OnlyLevelsWithAddBitAndTheAdministratorGetTheForm()
        ' Level 2 lacks the bit with value 1 and is sent to the list page. Level 3 (1 + 2) has
        ' that bit and gets the form.
        AssertRedirect("UserLanguagelist.aspx", GetPage(NewUser(NewLevel(2)).Browser))
        Assert.Contains("name=""x_UserID""", Html(GetPage(NewUser(NewLevel(3)).Browser)))
        Assert.Contains("name=""x_UserID""", Html(GetPage(NewUser(-1).Browser)))
    End Sub

    <Fact>
    Public Sub BlankForm_ShowsPickListsLanguageBoxAndCaptions()
        Dim Page As String = Html(GetPage(NewUser(-1).Browser))
        ' On a blank form each pick list holds only the selected placeholder option.
        Assert.Matches("<select [^>]*name=""x_CompanyID""[^>]*><option value="""" selected>Please select</option></select>", Page)
        Assert.Matches("<select [^>]*name=""x_UserID""[^>]*><option value="""" selected>Please select</option></select>", Page)
        Assert.Contains("name=""x_LanguageCode"" value=""""", Page)
        For Each Caption As String In {"Company", "Language Code", "User"}
            Assert.Contains("<td>" & Caption & "</td>", Page)
        Next
    End Sub

    <Fact>
    Public Sub Copy_FillsFormFromRow_UnknownOrNonNumericKeyGoesToList()
        Dim Admin = NewUser(-1)
        Dim Company As Long = NewCompany()
        Dim Page As String = Html(GetPage(Admin.Browser, "?UserLanguageID=" & NewRow(Company, Admin.ID)))
        Assert.Contains(Selected(Company), Page)
        Assert.Contains(Selected(Admin.ID), Page)
        Assert.Contains("name=""x_LanguageCode"" value=""fr""", Page)
        ' The first key is the largest Int64, so no row has it; the second is not a number. Each
        ' is sent to the list page with a message.
        For Each Key As String In {"9223372036854775807", "1%20OR%201%3D1"}
            AssertRedirect("UserLanguagelist.aspx", GetPage(Admin.Browser, "?UserLanguageID=" & Key))
            ' The message is kept in the session and shown on the next page view, here the add
            ' page itself.
            Assert.Contains("<p class=""ewErrorMessage"">No records found</p>", Html(GetPage(Admin.Browser)))
        Next
    End Sub

    <Fact>
    Public Sub Add_InsertsRowBySignedInUserNow_CopiedRowStaysAsItWas()
        Dim Admin = NewUser(-1)
        Dim Company As Long = NewCompany()
        Dim Copied As Long = NewRow(Company, Admin.ID)
        ' The copy form is loaded first so the following post happens after a copy; the copied row
        ' must stay unchanged.
        Html(GetPage(Admin.Browser, "?UserLanguageID=" & Copied))
        AssertRedirect("UserLanguagelist.aspx", Post(Admin.Browser, "x_CompanyID=" & Company & "&x_LanguageCode=de&x_UserID=" & Admin.ID))
        Dim Added As DateTime = DateTime.Parse(Db("SELECT Date_Add FROM UserLanguage WHERE CompanyID = @p0 AND LanguageCode = 'de' AND UserID = @p1 AND UserID_Add = @p1", Company, Admin.ID))
        ' Date_Add is compared with local time and must fall within the minute before the check.
        Assert.InRange(Added, DateTime.Now.AddMinutes(-1), DateTime.Now)
        Assert.Equal("fr", CStr(Db("SELECT LanguageCode FROM UserLanguage WHERE UserLanguageID = @p0 AND UserID_Add IS NULL", Copied)))
        ' The company then has two rows: the copied one and the one just added.
        Assert.Equal(2L, Db("SELECT COUNT(*) FROM UserLanguage WHERE CompanyID = @p0", Company))
    End Sub

    <Fact>
    Public Sub RequiredFields_CompanyAndUserOnly_FormShownAgainWithPostedValues()
        Dim Admin = NewUser(-1)
        Dim Company As Long = NewCompany()
        ' An empty LanguageCode is accepted. Missing Company and User messages are joined by <br>
        ' in that order.
        Assert.Contains("<p class=""ewErrorMessage"">Please enter required field - Company<br>Please enter required field - User</p>", Html(Post(Admin.Browser, "x_LanguageCode=")))
        Dim Page As String = Html(Post(Admin.Browser, "x_CompanyID=" & Company & "&x_LanguageCode=es"))
        Assert.Contains("<p class=""ewErrorMessage"">Please enter required field - User</p>", Page)
        Assert.Contains(Selected(Company), Page)
        Assert.Contains("name=""x_LanguageCode"" value=""es""", Page)
        Assert.Equal(0L, Db("SELECT COUNT(*) FROM UserLanguage WHERE CompanyID = @p0", Company))
        ' The same post with an empty language code succeeds once User is supplied.
        AssertRedirect("UserLanguagelist.aspx", Post(Admin.Browser, "x_CompanyID=" & Company & "&x_LanguageCode=&x_UserID=" & Admin.ID))
        Assert.Equal(1L, Db("SELECT COUNT(*) FROM UserLanguage WHERE CompanyID = @p0", Company))
    End Sub

    <Fact>
    Public Sub AddRefused_NonNumericOrRejectedRow_ErrorShownWithPostedValues()
        Dim Admin = NewUser(-1)
        Dim Company As Long = NewCompany()
        Dim Page As String = Html(Post(Admin.Browser, "x_CompanyID=" & Company & "&x_LanguageCode=pt&x_UserID=1%20OR%201%3D1"))
        Assert.Contains("<p class=""ewErrorMessage"">", Page)
        Assert.Contains(Selected(Company), Page)
        ' The non-numeric posted user matches no option, so the placeholder is shown without
        ' "selected".
        Assert.Matches("name=""x_UserID""[^>]*><option value="""">Please select</option></select>", Page)
        Assert.Contains("name=""x_LanguageCode"" value=""pt""", Page)
        ' The company key is offset by a million so it matches no company, and the database's
        ' foreign key error text appears on the page.
        Page = Html(Post(Admin.Browser, "x_CompanyID=" & (Company + 1000000) & "&x_LanguageCode=pt&x_UserID=" & Admin.ID))
        Assert.Contains("FOREIGN KEY constraint failed", Page)
        Assert.Contains(Selected(Admin.ID), Page)
        ' Neither refused post stored a row attributed to this administrator.
        Assert.Equal(0L, Db("SELECT COUNT(*) FROM UserLanguage WHERE UserID_Add = @p0", Admin.ID))
    End Sub

    <Fact>
    Public Sub UserIDFilter_CopyFormListsAnotherUserOnlyForTheAdministrator()
        Dim Admin = NewUser(-1)
        ' Level 1 grants only the add bit.
        Dim Clerk = NewUser(NewLevel(1))
        Dim Company As Long = NewCompany()
        Dim ClerksRow As Long = NewRow(Company, Clerk.ID)
        Dim AdminsRow As Long = NewRow(Company, Admin.ID)
        Assert.Contains(Selected(Clerk.ID), Html(GetPage(Admin.Browser, "?UserLanguageID=" & ClerksRow)))
        Assert.Contains(Selected(Clerk.ID), Html(GetPage(Clerk.Browser, "?UserLanguageID=" & ClerksRow)))
        ' When the clerk copies the administrator's row, the administrator is not offered in the
        ' user list at all.
        Assert.DoesNotContain("<option value=""" & Admin.ID & """", Html(GetPage(Clerk.Browser, "?UserLanguageID=" & AdminsRow)))
    End Sub

    <Fact>
    Public Sub Messages_ShownOnceThenCleared()
        Dim Admin = NewUser(-1)
        ' LanguageCode is left out of the post entirely, and the add still succeeds.
        AssertRedirect("UserLanguagelist.aspx", Post(Admin.Browser, "x_CompanyID=" & NewCompany() & "&x_UserID=" & Admin.ID))
        Assert.Contains("<p class=""ewSuccessMessage"">Add succeeded</p>", Html(GetPage(Admin.Browser)))
        ' Key 0 matches no row, so the page sends the browser to the list with a "No records
        ' found" message.
        AssertRedirect("UserLanguagelist.aspx", GetPage(Admin.Browser, "?UserLanguageID=0"))
        Dim Page As String = Html(GetPage(Admin.Browser))
        Assert.DoesNotContain("Add succeeded", Page)
        Assert.Contains("No records found", Page)
        ' A second view shows the message is cleared after it has been displayed once.
        Assert.DoesNotContain("No records found", Html(GetPage(Admin.Browser)))
    End Sub
End Class
