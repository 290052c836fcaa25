''' <summary>
''' Handles adding one row to the UserLanguage table. Page_Load creates the nested cUserLanguage_add
''' object and makes it the current page. It then runs Page_Init, which checks login and add
''' permission and creates the form object, followed by Page_Main. On a first request Page_Main
''' starts from a blank record, or from a copy of the row whose key is in the query string. On a
''' post carrying a_add it reads, validates and inserts the submitted values, then renders the row
''' in add mode with company and user lookup lists. Messages cross requests through three session
''' keys that ShowMessage clears once written, and Page_Terminate releases the connection and table
''' objects and redirects when given a URL.
''' </summary>
Public Class UserLanguageadd
    Inherits AspNetMaker9_Travel_System_Centralized

    ''' <summary>
    ''' Created anew on every Page_Load and disposed in Page_Unload, so the page object never
    ''' outlives one request.
    ''' </summary>
    Public UserLanguage_add As cUserLanguage_add

    '
    ' Page_Load
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Page Init
        UserLanguage_add = New cUserLanguage_add(Me)
        ' Set before Page_Init so the new page object is already the current page while security
        ' checks and form setup run.
        CurrentPage = UserLanguage_add
        ' Page_Init can call Page_Terminate with login.aspx or the list page, and
        ' Response.Redirect then ends the request, so Page_Main only runs for a logged-in user
        ' allowed to add.
        UserLanguage_add.Page_Init()

        ' Buffering keeps output on the server, so the Response.Clear in Page_Terminate can drop
        ' anything written before a redirect.
        Response.Buffer = True

        ' Page Header
        ew_Header(False)

        ' Page Main
        UserLanguage_add.Page_Main()

    End Sub

    '
    ' Page_Unload
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Dispose runs Page_Terminate with an empty URL, which releases the connection and table
        ' objects without redirecting; the check covers a field that Page_Load never assigned.
        If Not UserLanguage_add Is Nothing Then
            UserLanguage_add.Dispose()
        End If
    End Sub

    '
    ' Page Class
    '
    Public Class cUserLanguage_add
        Inherits AspNetMakerPage
        Implements IDisposable

        ''' <summary>
        ''' Working values for the lookup queries in RenderRow; each lookup overwrites them, so
        ''' nothing in them is carried from one field or call to the next.
        ''' </summary>
        Private drWrk As System.Data.Common.DbDataReader
        Private sSqlWrk As String
        Private sWhereWrk As String
        Private sFilterWrk As String
        Private alwrk As ArrayList

        Public PageHeader As String = ""
        Public PageFooter As String = ""
        Public DbMasterFilter As String
        Public DbDetailFilter As String

        Public Priv As Integer

        ''' <summary>
        ''' Filled by LoadOldRecord when a key is stored, and Nothing when none is; Page_Main turns
        ''' it into the RsOld dictionary handed to AddRow and its insert events.
        ''' </summary>
        Public OldRecordset As SqlClient.SqlDataReader = Nothing
        ''' <summary>
        ''' On a first request it is True when the query string names a key, which selects the copy
        ''' action C instead of the blank action I.
        ''' </summary>
        Public CopyRecord As Boolean

        '
        ' Custom message
        '
        Public Property Message() As String
            Get
                ' Returns whatever text has built up in the session since ShowMessage last cleared
                ' this key.
                Return ew_Session("Travel_System_Centralized_Message")
            End Get
            Set(ByVal v As String)
                ' The setter does not replace the stored text: it passes it to ew_AddMessage with
                ' the new value and stores the result, so several assignments before ShowMessage
                ' build up under one key.
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Message"))
                ew_AddMessage(sMsg, v)
                ew_Session("Travel_System_Centralized_Message") = sMsg
            End Set
        End Property

        '
        ' Custom Error message
        '
        Public Property FailureMessage() As String
            Get
                ' Same session pattern as Message, under a separate key for failure text.
                Return ew_Session("Travel_System_Centralized_Failure_Message")
            End Get
            Set(ByVal v As String)
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Failure_Message"))
                ew_AddMessage(sMsg, v)
                ew_Session("Travel_System_Centralized_Failure_Message") = sMsg
            End Set
        End Property

        '
        ' Custom Success message
        '
        Public Property SuccessMessage() As String
            Get
                ' Same session pattern as Message, under a separate key for success text.
                Return ew_Session("Travel_System_Centralized_Success_Message")
            End Get
            Set(ByVal v As String)
                Dim sMsg As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMsg, v)
                ew_Session("Travel_System_Centralized_Success_Message") = sMsg
            End Set
        End Property

        '
        ' Show message
        '
        Public Sub ShowMessage()
            ' Writes the general, success and failure messages in that fixed order. Each passes
            ' through the Message_Showing hook, which may change it by reference, and is cleared
            ' from the session after writing so it shows only once.
            Dim sMessage As String = Message
            Message_Showing(sMessage, "")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Message") = "" ' Clear message in Session
            End If
            sMessage = SuccessMessage
            Message_Showing(sMessage, "success")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewSuccessMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Success_Message") = "" ' Clear message in Session
            End If
            sMessage = FailureMessage
            Message_Showing(sMessage, "failure")
            If ew_NotEmpty(sMessage) Then ' Message in Session, display
                ew_Write("<p class=""ewErrorMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Failure_Message") = "" ' Clear message in Session
            End If
        End Sub
        ''' <summary>
        ''' Result always ends in "?" or "&amp;", so callers can append parameters directly; with
        ''' tokens on and TableVar "X" it yields "page?t=X&amp;".
        ''' </summary>
        Public ReadOnly Property PageUrl() As String
            Get
                Dim sUrl As String = ew_CurrentPage() & "?"
                If UserLanguage.UseTokenInUrl Then sUrl &= "t=" & UserLanguage.TableVar & "&"
                Return sUrl
            End Get
        End Property

        '
        ' Show Page Header
        '
        Public Sub ShowPageHeader()
            ' The Page_DataRendering hook may change the header by reference; an empty result
            ' writes nothing.
            Dim sHeader As String = PageHeader
            Page_DataRendering(sHeader)
            If ew_NotEmpty(sHeader) Then ' Header exists, display
                ew_Write("<p class=""aspnetmaker"">" & sHeader & "</p>")
            End If
        End Sub

        '
        ' Show Page Footer
        '
        Public Sub ShowPageFooter()
            ' Same as the header, but through the Page_DataRendered hook.
            Dim sFooter As String = PageFooter
            Page_DataRendered(sFooter)
            If ew_NotEmpty(sFooter) Then ' Footer exists, display
                ew_Write("<p class=""aspnetmaker"">" & sFooter & "</p>")
            End If
        End Sub

        '
        '  Validate page request
        '
        Public Function IsPageRequest() As Boolean
            ' With tokens in use, a t value in the query string is checked after the form's, so it
            ' wins when both exist, and the result is False when neither exists; without tokens
            ' every request counts.
            If UserLanguage.UseTokenInUrl Then
                Dim bPageRequest As Boolean = False
                If Not ObjForm Is Nothing Then
                    bPageRequest = (UserLanguage.TableVar = ObjForm.GetValue("t"))
                End If
                If ew_Get("t") <> "" Then
                    bPageRequest = (UserLanguage.TableVar = ew_Get("t"))
                End If
                Return bPageRequest
            Else
                Return True
            End If
        End Function

        ' Page ID
        Public ReadOnly Property AspNetPage() As UserLanguageadd
            Get
                ' m_ParentPage comes from the constructor, and DirectCast throws
                ' InvalidCastException if that page is not a UserLanguageadd.
                Return DirectCast(m_ParentPage, UserLanguageadd)
            End Get
        End Property

        ' Table object (UserLanguage)
        Public Overloads Property UserLanguage() As cUserLanguage
            Get
                ' The table objects live on the parent page, so this page object and its parent
                ' always share one instance.
                Return Me.ParentPage.UserLanguage
            End Get
            Set(ByVal v As cUserLanguage)
                Me.ParentPage.UserLanguage = v
            End Set
        End Property

        ' Table object (Users)
        Public Property Users() As cUsers
            Get
                Return Me.ParentPage.Users
            End Get
            Set(ByVal v As cUsers)
                Me.ParentPage.Users = v
            End Set
        End Property

        '
        ' Constructor
        '
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)

            ' Initialize parent page
            m_ParentPage = APage
            ' The page object registers itself as the page, next to the parent it was given.
            m_Page = Me

            ' Page ID
            m_PageID = "add"

            ' Page object name
            m_PageObjName = "UserLanguage_add"

            ' Page object type name
            m_PageObjTypeName = "cUserLanguage_add"

            ' Initialize table object
            If Me.Language Is Nothing Then
                ' Each object is created only when missing, so an instance already on the parent
                ' page is reused, not replaced.
                Me.Language = New cLanguage(Me)
            End If
            If UserLanguage Is Nothing Then
                Me.UserLanguage = New cUserLanguage(Me)
            End If
            If Users Is Nothing Then
                Me.Users = New cUsers(Me)
            End If

            ' Table name
            m_TableName = "UserLanguage"

            ' Table object
            m_Table = UserLanguage
            ' Made current here so code that reads CurrentTable works on the UserLanguage table
            ' object.
            CurrentTable = UserLanguage

            ' Connect to database
            If Conn Is Nothing Then Conn = New cConnection

        End Sub

        '
        ' Page_Init
        '
        Public Sub Page_Init()
            ' Checks run in a fixed order: optional auto-login, loading the user level for this
            ' table, the add permission, then the user ID. Any failing check saves the URL and
            ' redirects through Page_Terminate.
            Security = New cAdvancedSecurity(Me)

            ' AutoLogin is tried only for a user who is not logged in, and the login test is
            ' repeated right after.
            If Not Security.IsLoggedIn() Then Security.AutoLogin()
            If Not Security.IsLoggedIn() Then
                ' The current URL is saved before the redirect so the login page can return here
                ' afterwards.
                Security.SaveLastUrl()
                Page_Terminate("login.aspx")
            End If
            Security.TablePermission_Loading()
            ' Loads the permissions for TableName, set to "UserLanguage" in the constructor,
            ' between the two permission events.
            Security.LoadCurrentUserLevel(TableName)
            Security.TablePermission_Loaded()
            ' Login is tested again after the user level is loaded, before CanAdd is read.
            If Not Security.IsLoggedIn() Then
                Security.SaveLastUrl()
                Page_Terminate("login.aspx")
            End If
            ' A logged-in user without add permission goes to the list page, not the login page.
            If Not Security.CanAdd Then
                Security.SaveLastUrl()
                Page_Terminate("UserLanguagelist.aspx")
            End If
            Security.UserID_Loading()
            ' The user ID is loaded only for a logged-in user, still wrapped by both user-ID
            ' events.
            If Security.IsLoggedIn() Then Security.LoadUserID()
            Security.UserID_Loaded()

            ' Create form object
            ObjForm = New cFormObj
            ' ObjForm must exist before Page_Main, which reads a_add and the field values from it.
            ParentPage.Page_Loading()

            ' Page Load event
            Page_Load()

        End Sub

        '
        ' Page_Terminate
        '
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' The IDisposable path into Page_Terminate; the empty URL means clean-up without a
            ' redirect.
            Page_Terminate("")
        End Sub

        ''' <summary>
        ''' Runs the unload hooks, lets Page_Redirecting change the target by reference, disposes
        ''' the connection and both table objects, and redirects only when the final URL is not
        ''' empty.
        ''' </summary>
        Public Sub Page_Terminate(ByVal url As String)

            ' Page Unload event
            Page_Unload()
            ParentPage.Page_Unloaded()

            ' Page Redirecting event
            Dim sPageUrl As String = url
            Page_Redirecting(sPageUrl)

            ' Close connection
            Conn.Dispose()

            ' Clean up other objects
            UserLanguage.Dispose()
            Users.Dispose()

            ' Go to url if specified
            If ew_NotEmpty(sPageUrl) Then
                ' Clear drops any buffered output, so the redirect response carries no partial
                ' page.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(sPageUrl)
            End If

        End Sub

        '
        ' Page main
        '
        Public Sub Page_Main()

            ' Process form if post back
            If ew_NotEmpty(ObjForm.GetValue("a_add")) Then
                ' The order matters: the action comes from the form, LoadOldRecord uses the key
                ' kept from the earlier request, and only then are the submitted values read.
                UserLanguage.CurrentAction = ObjForm.GetValue("a_add") ' Get form action
                CopyRecord = LoadOldRecord() ' Load old recordset
                LoadFormValues() ' Load form values

                ' Validate form
                If Not ValidateForm() Then
                    ' A failed validation becomes action I, so the Select below does nothing, and
                    ' the submitted values are put back with the errors in gsFormError shown as a
                    ' failure.
                    UserLanguage.CurrentAction = "I" ' Form error, reset action
                    UserLanguage.EventCancelled = True ' Event cancelled
                    RestoreFormValues()
                    FailureMessage = gsFormError
                End If
            Else ' Not post back

                ' Load key values from QueryString
                CopyRecord = True
                ' With ?UserLanguageID=5 the key becomes 5 and action C copies row 5 into the
                ' form; without it the key is cleared and default values fill a blank form.
                If ew_Get("UserLanguageID") <> "" Then
                    UserLanguage.UserLanguageID.QueryStringValue = ew_Get("UserLanguageID")
                    ' SetKey keeps the key, and LoadOldRecord reads it back with GetKey when the
                    ' form is posted.
                    UserLanguage.SetKey("UserLanguageID", UserLanguage.UserLanguageID.CurrentValue) ' Set up key
                Else
                    UserLanguage.SetKey("UserLanguageID", "") ' Clear key
                    CopyRecord = False
                End If
                If CopyRecord Then
                    UserLanguage.CurrentAction = "C" ' Copy record
                Else
                    UserLanguage.CurrentAction = "I" ' Display blank record
                    LoadDefaultValues() ' Load default values
                End If
            End If

            ' Perform action based on action code
            Select Case UserLanguage.CurrentAction
                ' Action I, and any code not listed, needs no work before rendering.
                Case "I" ' Blank record, no action required
                Case "C" ' Copy an existing record
                    ' A false LoadRow, whether no row matched or the query failed, stores the
                    ' NoRecord message and returns to the list page.
                    If Not LoadRow() Then ' Load record based on key
                        FailureMessage = Language.Phrase("NoRecord") ' No record
                        Page_Terminate("UserLanguagelist.aspx") ' No matching record, return to list
                    End If
                Case "A" ' Add new record
                    UserLanguage.SendEmail = True ' Send email on add success
                    ' Conn.GetRow turns the old record reader into the dictionary AddRow receives
                    ' as RsOld.
                    If AddRow(Conn.GetRow(OldRecordset)) Then 'Add success
                        SuccessMessage = Language.Phrase("AddSuccess") 'Set up success message
                        Dim sReturnUrl As String = UserLanguage.ReturnUrl
                        ' When the return URL is the view page, ViewUrl replaces it so the view
                        ' opens with the key in its URL.
                        If ew_GetPageName(sReturnUrl) = "UserLanguageview.aspx" Then
                            sReturnUrl = UserLanguage.ViewUrl 'View paging, return to view page with keyurl directly
                        End If
                        Page_Terminate(sReturnUrl) 'Return to caller
                    Else
                        ' AddRow has already stored the failure text, so here the form is only
                        ' refilled with what was submitted.
                        UserLanguage.EventCancelled = True ' Event cancelled
                        RestoreFormValues() 'Add failed, restore form values
                    End If
            End Select

            ' Render row
            UserLanguage.RowType = 2 ' Render add type
            UserLanguage.ResetAttrs()
            RenderRow()
        End Sub

        '
        ' Get upload files
        '
        Public Sub GetUploadFiles()
            ' Saves the form index, reads a_confirm at index 0, then restores the index so other
            ' reads of ObjForm see it unchanged.
            Dim confirmPage As Boolean
            ' Get upload data
            Dim index As Integer = ObjForm.Index
            ObjForm.Index = 0
            confirmPage = ew_NotEmpty(ObjForm.GetValue("a_confirm"))
            ObjForm.Index = index
        End Sub

        '
        ' Load default values
        '
        Public Sub LoadDefaultValues()
            ' Every editable field starts as DBNull with OldValue equal to CurrentValue, so a
            ' blank form begins with no value recorded as changed; UserLanguageID is not set here.
            UserLanguage.CompanyID.CurrentValue = System.DBNull.Value
            UserLanguage.CompanyID.OldValue = UserLanguage.CompanyID.CurrentValue
            UserLanguage.LanguageCode.CurrentValue = System.DBNull.Value
            UserLanguage.LanguageCode.OldValue = UserLanguage.LanguageCode.CurrentValue
            UserLanguage.UserID.CurrentValue = System.DBNull.Value
            UserLanguage.UserID.OldValue = UserLanguage.UserID.CurrentValue
            UserLanguage.UserID_Add.CurrentValue = System.DBNull.Value
            UserLanguage.UserID_Add.OldValue = UserLanguage.UserID_Add.CurrentValue
            UserLanguage.Date_Add.CurrentValue = System.DBNull.Value
            UserLanguage.Date_Add.OldValue = UserLanguage.Date_Add.CurrentValue
        End Sub

        '
        ' Load form values
        '
        Public Sub LoadFormValues()

            ' Field CompanyID
            If Not UserLanguage.CompanyID.FldIsDetailKey Then UserLanguage.CompanyID.FormValue = ObjForm.GetValue("x_CompanyID")

            ' Field LanguageCode
            If Not UserLanguage.LanguageCode.FldIsDetailKey Then UserLanguage.LanguageCode.FormValue = ObjForm.GetValue("x_LanguageCode")

            ' Field UserID
            If Not UserLanguage.UserID.FldIsDetailKey Then UserLanguage.UserID.FormValue = ObjForm.GetValue("x_UserID")

            ' Field UserID_Add
            If Not UserLanguage.UserID_Add.FldIsDetailKey Then UserLanguage.UserID_Add.FormValue = ObjForm.GetValue("x_UserID_Add")

            ' Field Date_Add
            If Not UserLanguage.Date_Add.FldIsDetailKey Then
                ' For Date_Add the submitted text is stored first, and only when the form actually
                ' carries x_Date_Add is CurrentValue passed through ew_UnformatDateTime with
                ' format code 11.
                UserLanguage.Date_Add.FormValue = ObjForm.GetValue("x_Date_Add")
                If ObjForm.HasValue("x_Date_Add") Then
                    UserLanguage.Date_Add.CurrentValue = ew_UnformatDateTime(UserLanguage.Date_Add.CurrentValue, 11)
                End If
            End If
        End Sub

        '
        ' Restore form values
        '
        Public Sub RestoreFormValues()
            ' The old record is reloaded first, and the submitted values then overwrite the
            ' current values, so the form shows what the user typed and not the stored row.
            LoadOldRecord() ' Load old recordset
            UserLanguage.CompanyID.CurrentValue = UserLanguage.CompanyID.FormValue
            UserLanguage.LanguageCode.CurrentValue = UserLanguage.LanguageCode.FormValue
            UserLanguage.UserID.CurrentValue = UserLanguage.UserID.FormValue
            UserLanguage.UserID_Add.CurrentValue = UserLanguage.UserID_Add.FormValue
            UserLanguage.Date_Add.CurrentValue = UserLanguage.Date_Add.FormValue
            ' The date is unformatted with the same code 11 used in LoadFormValues, so both paths
            ' leave Date_Add in one form.
            UserLanguage.Date_Add.CurrentValue = ew_UnformatDateTime(UserLanguage.Date_Add.CurrentValue, 11)
            UserLanguage.UserLanguageID.CurrentValue = UserLanguage.UserLanguageID.FormValue
        End Sub

        '
        ' Load row based on key values
        '
        Public Function LoadRow() As Boolean
            ' Builds the key filter, lets Row_Selecting change it, and reads the first matching
            ' row. It returns False when no row matches or any exception occurs, and the Finally
            ' closes the temporary reader on every path, including both early returns.
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim sSql As String
            ' Call Row Selecting event
            Dim sFilter As String = UserLanguage.KeyFilter
            UserLanguage.Row_Selecting(sFilter)

            ' Load SQL based on filter
            UserLanguage.CurrentFilter = sFilter
            sSql = UserLanguage.SQL
            Try
                dr = Conn.GetTempDataReader(sSql)
                If dr.Read() Then
                    LoadRowValues(dr) ' Load row values
                Else
                    Return False
                End If
            Catch
                Return False
            Finally
                Conn.CloseTempDataReader()
            End Try
            Return True
        End Function

        '
        ' Load row values from recordset
        '
        Public Sub LoadRowValues(ByRef dr As SqlClient.SqlDataReader)
            Dim RowObj As System.Collections.Specialized.OrderedDictionary = Nothing
            ' Returns quietly on a missing reader; otherwise the caller must already have moved
            ' the reader onto a row with Read.
            If dr Is Nothing Then Exit Sub

            ' Call Recordset Selected event
            RowObj = Conn.GetRow(dr)
            UserLanguage.Row_Selected(RowObj)
            UserLanguage.UserLanguageID.DbValue = RowObj.Item("UserLanguageID")
            UserLanguage.CompanyID.DbValue = RowObj.Item("CompanyID")
            UserLanguage.LanguageCode.DbValue = RowObj.Item("LanguageCode")
            UserLanguage.UserID.DbValue = RowObj.Item("UserID")
            UserLanguage.UserID_Add.DbValue = RowObj.Item("UserID_Add")
            UserLanguage.Date_Add.DbValue = RowObj.Item("Date_Add")
            UserLanguage.UserID_Edit.DbValue = RowObj.Item("UserID_Edit")
            UserLanguage.Date_Edit.DbValue = RowObj.Item("Date_Edit")
        End Sub

        ' Load old record
        Public Function LoadOldRecord() As Boolean
            ' Returns False when no key is stored; when a stored key finds its row, the values are
            ' loaded and it returns True.
            Dim bValidKey As Boolean = True

            ' Load key values from Session
            If ew_NotEmpty(UserLanguage.GetKey("UserLanguageID")) Then
                UserLanguage.UserLanguageID.CurrentValue = UserLanguage.GetKey("UserLanguageID") ' UserLanguageID
            Else
                bValidKey = False
            End If

            ' Load oldrecordset
            If bValidKey Then
                ' The key filter is built from the key just copied into
                ' UserLanguageID.CurrentValue.
                UserLanguage.CurrentFilter = UserLanguage.KeyFilter
                Dim sSql As String = UserLanguage.SQL
                OldRecordset = Conn.GetTempDataReader(sSql)
                If Not OldRecordset Is Nothing AndAlso OldRecordset.Read() Then
                    LoadRowValues(OldRecordset)
                    Return True
                End If
            Else
                ' Set to Nothing so Conn.GetRow later gets Nothing and not a reader from an
                ' earlier call.
                OldRecordset = Nothing
            End If
            Return bValidKey
        End Function

        '
        ' Render row values based on field settings
        '
        Public Sub RenderRow()

            ' Call Row Rendering event
            UserLanguage.Row_Rendering()
            ' View branch for RowType 1; Page_Main always sets 2, so from this page it is reached
            ' only when another caller sets RowType 1.
            If UserLanguage.RowType = 1 Then ' View row

                ' CompanyID
                If ew_NotEmpty(UserLanguage.CompanyID.CurrentValue) Then
                    ' With CompanyID 7 the query becomes SELECT [Name_Unused] FROM [dbo].[Company]
                    ' WHERE ([CompanyID] >= 0) AND ([CompanyID] = 7) ORDER BY [Name_Unused] Asc;
                    ' the table filter comes first and each part is wrapped in parentheses.
                    sFilterWrk = "[CompanyID] = " & LookupKeyValue(UserLanguage.CompanyID.CurrentValue)
                    sSqlWrk = "SELECT [Name_Unused] FROM [dbo].[Company]"
                    sWhereWrk = ""
                    sLookupTblFilter = "[CompanyID] >= 0"
                    If ew_NotEmpty(sLookupTblFilter) Then
                        If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                        sWhereWrk = sWhereWrk & "(" & sLookupTblFilter & ")"
                    End If
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                        sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                    sSqlWrk = sSqlWrk & " ORDER BY [Name_Unused] Asc"
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read Then
                        UserLanguage.CompanyID.ViewValue = drWrk("Name_Unused")
                    Else
                        ' When no company matches, the raw ID is shown instead of a name.
                        UserLanguage.CompanyID.ViewValue = UserLanguage.CompanyID.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    ' An empty CompanyID shows DBNull and runs no lookup.
                    UserLanguage.CompanyID.ViewValue = System.DBNull.Value
                End If
                UserLanguage.CompanyID.ViewCustomAttributes = ""

                ' LanguageCode
                UserLanguage.LanguageCode.ViewValue = UserLanguage.LanguageCode.CurrentValue
                UserLanguage.LanguageCode.ViewCustomAttributes = ""

                ' UserID
                If ew_NotEmpty(UserLanguage.UserID.CurrentValue) Then
                    ' Same lookup pattern as CompanyID but against Users with no table filter,
                    ' showing FullName or the raw ID when nothing matches.
                    sFilterWrk = "[UserID] = " & LookupKeyValue(UserLanguage.UserID.CurrentValue)
                    sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                        sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                    sSqlWrk = sSqlWrk & " ORDER BY [FullName] Asc"
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read Then
                        UserLanguage.UserID.ViewValue = drWrk("FullName")
                    Else
                        UserLanguage.UserID.ViewValue = UserLanguage.UserID.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    UserLanguage.UserID.ViewValue = System.DBNull.Value
                End If
                UserLanguage.UserID.ViewCustomAttributes = ""

                ' UserID_Add
                If ew_NotEmpty(UserLanguage.UserID_Add.CurrentValue) Then
                    ' The UserID_Add and UserID_Edit lookups also read FullName from Users by
                    ' UserID, but add no ORDER BY.
                    sFilterWrk = "[UserID] = " & LookupKeyValue(UserLanguage.UserID_Add.CurrentValue)
                    sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                        sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read Then
                        UserLanguage.UserID_Add.ViewValue = drWrk("FullName")
                    Else
                        UserLanguage.UserID_Add.ViewValue = UserLanguage.UserID_Add.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    UserLanguage.UserID_Add.ViewValue = System.DBNull.Value
                End If
                UserLanguage.UserID_Add.ViewCustomAttributes = ""

                ' Date_Add
                UserLanguage.Date_Add.ViewValue = UserLanguage.Date_Add.CurrentValue
                ' The date view value is formatted with code 11, the same code used to unformat it
                ' on input.
                UserLanguage.Date_Add.ViewValue = ew_FormatDateTime(UserLanguage.Date_Add.ViewValue, 11)
                UserLanguage.Date_Add.ViewCustomAttributes = ""

                ' UserID_Edit
                If ew_NotEmpty(UserLanguage.UserID_Edit.CurrentValue) Then
                    sFilterWrk = "[UserID] = " & LookupKeyValue(UserLanguage.UserID_Edit.CurrentValue)
                    sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    sWhereWrk = ""
                    If sFilterWrk <> "" Then
                        If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                        sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                    End If
                    If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                    drWrk = Conn.GetTempDataReader(sSqlWrk)
                    If drWrk.Read Then
                        UserLanguage.UserID_Edit.ViewValue = drWrk("FullName")
                    Else
                        UserLanguage.UserID_Edit.ViewValue = UserLanguage.UserID_Edit.CurrentValue
                    End If
                    Conn.CloseTempDataReader()
                Else
                    UserLanguage.UserID_Edit.ViewValue = System.DBNull.Value
                End If
                UserLanguage.UserID_Edit.ViewCustomAttributes = ""

                ' Date_Edit
                UserLanguage.Date_Edit.ViewValue = UserLanguage.Date_Edit.CurrentValue
                UserLanguage.Date_Edit.ViewValue = ew_FormatDateTime(UserLanguage.Date_Edit.ViewValue, 11)
                UserLanguage.Date_Edit.ViewCustomAttributes = ""

                ' CompanyID
                UserLanguage.CompanyID.LinkCustomAttributes = ""
                ' Link attributes, href and tooltip are cleared for the five fields the add form
                ' lists.
                UserLanguage.CompanyID.HrefValue = ""
                UserLanguage.CompanyID.TooltipValue = ""

                ' LanguageCode
                UserLanguage.LanguageCode.LinkCustomAttributes = ""
                UserLanguage.LanguageCode.HrefValue = ""
                UserLanguage.LanguageCode.TooltipValue = ""

                ' UserID
                UserLanguage.UserID.LinkCustomAttributes = ""
                UserLanguage.UserID.HrefValue = ""
                UserLanguage.UserID.TooltipValue = ""

                ' UserID_Add
                UserLanguage.UserID_Add.LinkCustomAttributes = ""
                UserLanguage.UserID_Add.HrefValue = ""
                UserLanguage.UserID_Add.TooltipValue = ""

                ' Date_Add
                UserLanguage.Date_Add.LinkCustomAttributes = ""
                UserLanguage.Date_Add.HrefValue = ""
                UserLanguage.Date_Add.TooltipValue = ""
            ElseIf UserLanguage.RowType = 2 Then ' Add row

                ' CompanyID
                UserLanguage.CompanyID.EditCustomAttributes = "class='Company'"
                If Convert.ToString(UserLanguage.CompanyID.CurrentValue) = "" Then
                    sFilterWrk = "0=1"
                Else
                    sFilterWrk = "[CompanyID] = " & LookupKeyValue(UserLanguage.CompanyID.CurrentValue)
                End If
                sSqlWrk = "SELECT [CompanyID], [Name_Unused] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[Company]"
                sWhereWrk = ""
                sLookupTblFilter = "[CompanyID] >= 0"
                If ew_NotEmpty(sLookupTblFilter) Then
                    If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                    sWhereWrk = sWhereWrk & "(" & sLookupTblFilter & ")"
                End If
                If sFilterWrk <> "" Then
                    If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                    sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                End If
                If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                sSqlWrk = sSqlWrk & " ORDER BY [Name_Unused] Asc"
                alwrk = Conn.GetRows(sSqlWrk)
                ' A placeholder row goes in at index 0 with key "0" set to an empty value and key
                ' "1" set to the PleaseSelect phrase, ahead of the query results.
                alwrk.Insert(0, New System.Collections.Specialized.OrderedDictionary())
                DirectCast(alwrk(0), System.Collections.Specialized.OrderedDictionary).Add("0", "")
                DirectCast(alwrk(0), System.Collections.Specialized.OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                UserLanguage.CompanyID.EditValue = alwrk

                ' LanguageCode
                UserLanguage.LanguageCode.EditCustomAttributes = ""
                ' The free-text code is HTML-encoded before it becomes the edit value.
                UserLanguage.LanguageCode.EditValue = ew_HtmlEncode(UserLanguage.LanguageCode.CurrentValue)

                ' UserID
                UserLanguage.UserID.EditCustomAttributes = ""
                If Convert.ToString(UserLanguage.UserID.CurrentValue) = "" Then
                    sFilterWrk = "0=1"
                Else
                    sFilterWrk = "[UserID] = " & LookupKeyValue(UserLanguage.UserID.CurrentValue)
                End If
                ' Each user row also returns its CompanyID as SelectFilterFld, next to FullName as
                ' the display field.
                sSqlWrk = "SELECT [UserID], [FullName] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], [CompanyID] AS [SelectFilterFld] FROM [dbo].[Users]"
                sWhereWrk = ""
                If sFilterWrk <> "" Then
                    If sWhereWrk <> "" Then sWhereWrk = sWhereWrk & " AND "
                    sWhereWrk = sWhereWrk & "(" & sFilterWrk & ")"
                End If
                ' Users.AddUserIDFilter receives the where clause after the key filter is added,
                ' and may extend it before the WHERE is attached.
                sWhereWrk = Users.AddUserIDFilter(sWhereWrk) ' Call Add User ID filter
                If sWhereWrk <> "" Then sSqlWrk = sSqlWrk & " WHERE " & sWhereWrk
                sSqlWrk = sSqlWrk & " ORDER BY [FullName] Asc"
                alwrk = Conn.GetRows(sSqlWrk)
                alwrk.Insert(0, New System.Collections.Specialized.OrderedDictionary())
                DirectCast(alwrk(0), System.Collections.Specialized.OrderedDictionary).Add("0", "")
                DirectCast(alwrk(0), System.Collections.Specialized.OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                ' The user placeholder gets a third entry, "2", which the company placeholder
                ' lacks.
                DirectCast(alwrk(0), System.Collections.Specialized.OrderedDictionary).Add("2", "")
                UserLanguage.UserID.EditValue = alwrk

                ' CompanyID
                UserLanguage.CompanyID.HrefValue = ""

                ' LanguageCode
                UserLanguage.LanguageCode.HrefValue = ""

                ' UserID
                UserLanguage.UserID.HrefValue = ""

                ' UserID_Add
                UserLanguage.UserID_Add.HrefValue = ""

                ' Date_Add
                UserLanguage.Date_Add.HrefValue = ""
            End If
            ' Field titles are set up only for RowType 2, 3 or 4.
            If UserLanguage.RowType = 2 OrElse UserLanguage.RowType = 3 OrElse UserLanguage.RowType = 4 Then ' Add / Edit / Search row
                UserLanguage.SetupFieldTitles()
            End If

            ' Call Row Rendered event
            If UserLanguage.RowType <> 6 Then
                UserLanguage.Row_Rendered()
            End If
        End Sub

        '
        ' Format an integer key value for a lookup filter
        '
        Private Function LookupKeyValue(ByVal value As Object) As String
            ' Only an integer that parses under invariant culture reaches the SQL text: " -3 "
            ' gives "-3" and "42" gives "42", while "4x", an empty value or DBNull gives the
            ' literal NULL.
            Dim lngValue As Long
            If Long.TryParse(Convert.ToString(value), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lngValue) Then
                Return lngValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            Return "NULL"
        End Function

        ' Validate form
        Public Function ValidateForm() As Boolean

            ' Initialize form error message
            gsFormError = ""

            ' CompanyID and UserID are the only required fields; if both are empty gsFormError
            ' collects two messages, each made of the EnterRequiredField phrase, a dash and the
            ' field caption.
            If ew_Empty(UserLanguage.CompanyID.FormValue) Then
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & UserLanguage.CompanyID.FldCaption)
            End If
            If ew_Empty(UserLanguage.UserID.FormValue) Then
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & UserLanguage.UserID.FldCaption)
            End If

            ' Return validate result
            Dim bValid As Boolean = ew_Empty(gsFormError)

            ' Call Form_CustomValidate event
            Dim sFormCustomError As String = ""
            ' AndAlso means Form_CustomValidate runs only when the required-field checks passed,
            ' and its text is added to gsFormError after the built-in messages.
            bValid = bValid AndAlso Form_CustomValidate(sFormCustomError)
            ew_AddMessage(gsFormError, sFormCustomError)
            Return bValid
        End Function

        '
        ' Add record
        '
        Public Function AddRow(ByVal RsOld As System.Collections.Specialized.OrderedDictionary) As Boolean
            ' Builds RsNew from the current values; any exception at this stage stores its message
            ' and returns False before an insert is tried.
            Dim bInsertRow As Boolean = False
            Dim RsNew As System.Collections.Specialized.OrderedDictionary = New System.Collections.Specialized.OrderedDictionary()
            Try

                ' Field CompanyID
                UserLanguage.CompanyID.SetDbValue(RsNew, UserLanguage.CompanyID.CurrentValue, 0, False)

                ' Field LanguageCode
                UserLanguage.LanguageCode.SetDbValue(RsNew, UserLanguage.LanguageCode.CurrentValue, "", False)

                ' Field UserID
                UserLanguage.UserID.SetDbValue(RsNew, UserLanguage.UserID.CurrentValue, 0, False)

                ' Field UserID_Add
                UserLanguage.UserID_Add.DbValue = CurrentUserID() ' Update SQL
                RsNew("UserID_Add") = UserLanguage.UserID_Add.DbValue

                ' Field Date_Add
                UserLanguage.Date_Add.DbValue = ew_CurrentDateTime() ' Update SQL
                RsNew("Date_Add") = UserLanguage.Date_Add.DbValue
            Catch ex As Exception
                FailureMessage = ex.Message
                Return False
            End Try

            ' Call Row Inserting event
            If UserLanguage.Row_Inserting(RsOld, RsNew) Then
                Try
                    UserLanguage.Insert(RsNew)
                    bInsertRow = True
                Catch ex As Exception
                    ' An insert exception becomes the failure message and AddRow returns False, so
                    ' Page_Main refills the form.
                    FailureMessage = ex.Message
                    bInsertRow = False
                End Try
            Else
                If UserLanguage.CancelMessage <> "" Then
                    FailureMessage = UserLanguage.CancelMessage
                    UserLanguage.CancelMessage = ""
                Else
                    FailureMessage = Language.Phrase("InsertCancelled")
                End If
                bInsertRow = False
            End If
            If bInsertRow Then
                ' Get insert id if necessary
                UserLanguage.UserLanguageID.DbValue = Conn.GetLastInsertId()
                RsNew("UserLanguageID") = UserLanguage.UserLanguageID.DbValue
            End If

            ' Call Row Inserted event
            If bInsertRow Then
                ' Row_Inserted runs only after a successful insert and gets the same RsOld and
                ' RsNew.
                UserLanguage.Row_Inserted(RsOld, RsNew)
            End If
            Return bInsertRow
        End Function

        '
        ' Page Load event
        '
        Sub Page_Load()
        End Sub

        '
        ' Page Unload event
        '
        Sub Page_Unload()
        End Sub

        '
        ' Page Redirecting event
        '
        Sub Page_Redirecting(ByRef url As String)
        End Sub

        '
        ' Message Showing event
        ' type = ""|"success"|"failure"
        '
        Sub Message_Showing(ByRef msg As String, ByVal type As String)
        End Sub

        '
        ' Page Data Rendering event
        '
        Sub Page_DataRendering(ByRef header As String)
        End Sub

        '
        ' Page Data Rendered event
        '
        Sub Page_DataRendered(ByRef footer As String)
        End Sub

        '
        ' Form_CustomValidate event
        '
        Function Form_CustomValidate(ByRef CustomError As String) As Boolean

            'Return error message in CustomError
            Return True
        End Function
    End Class

End Class
