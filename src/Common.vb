'
' Common functions
'
Public Module ewGlobal

    ' Date formats by number
    Private ReadOnly ewDateFormats As New Dictionary(Of Integer, String) From {{11, "yyyy/MM/dd HH:mm:ss"}}

    '
    ' Session variable
    '
    Public Property ew_Session(ByVal Name As String) As Object
        Get
            Return HttpContext.Current.Session(Name)
        End Get
        Set(ByVal Value As Object)
            HttpContext.Current.Session(Name) = Value
        End Set
    End Property

    '
    ' Append a message, with a separator when the message already holds text
    '
    Public Sub ew_AddMessage(ByRef Msg As String, ByVal MsgToAdd As String)
        If ew_Empty(MsgToAdd) Then Exit Sub
        If ew_NotEmpty(Msg) Then Msg &= "<br>"
        Msg &= MsgToAdd
    End Sub

    '
    ' Empty value (Nothing, DBNull or "")
    '
    Public Function ew_Empty(ByVal Value As Object) As Boolean
        Return Convert.ToString(Value) = ""
    End Function

    Public Function ew_NotEmpty(ByVal Value As Object) As Boolean
        Return Not ew_Empty(Value)
    End Function

    '
    ' Write to the response
    '
    Public Sub ew_Write(ByVal Value As Object)
        HttpContext.Current.Response.Write(Value)
    End Sub

    '
    ' Query string value
    '
    Public Function ew_Get(ByVal Name As String) As String
        Return Convert.ToString(HttpContext.Current.Request.QueryString(Name))
    End Function

    '
    ' File name of the current page
    '
    Public Function ew_CurrentPage() As String
        Return ew_GetPageName(HttpContext.Current.Request.Path)
    End Function

    '
    ' File name of the page of a URL
    '
    Public Function ew_GetPageName(ByVal Url As String) As String
        If Url.Contains("?") Then Url = Url.Substring(0, Url.IndexOf("?"))
        Return Url.Substring(Url.LastIndexOf("/") + 1)
    End Function

    '
    ' Response headers: no caching unless asked, UTF-8
    '
    Public Sub ew_Header(ByVal Cache As Boolean)
        If Not Cache Then HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        HttpContext.Current.Response.Charset = "utf-8"
    End Sub

    Public Function ew_HtmlEncode(ByVal Value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(Value))
    End Function

    Public Function ew_CurrentDateTime() As DateTime
        Return DateTime.Now
    End Function

    '
    ' Format a date (an empty value passes through)
    '
    Public Function ew_FormatDateTime(ByVal Value As Object, ByVal NamedFormat As Integer) As Object
        If ew_Empty(Value) Then Return Value
        Return Convert.ToDateTime(Value).ToString(ewDateFormats(NamedFormat), CultureInfo.InvariantCulture)
    End Function

    '
    ' Date from its formatted text (an empty or unreadable value passes through)
    '
    Public Function ew_UnformatDateTime(ByVal Value As Object, ByVal NamedFormat As Integer) As Object
        Dim dt As DateTime
        If DateTime.TryParseExact(Convert.ToString(Value), ewDateFormats(NamedFormat), CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        Return Value
    End Function

    '
    ' Options of a select element from a field's EditValue rows (value, text), the current value selected
    '
    Public Function ew_SelectOptions(ByVal Fld As cField) As String
        Dim sOptions As String = ""
        For Each Row As OrderedDictionary In Fld.EditValue
            Dim sValue As String = Convert.ToString(Row(0))
            sOptions &= "<option value=""" & ew_HtmlEncode(sValue) & """"
            If sValue = Convert.ToString(Fld.CurrentValue) Then sOptions &= " selected"
            sOptions &= ">" & ew_HtmlEncode(Row(1)) & "</option>"
        Next
        Return sOptions
    End Function
End Module

'
' Field of a table
'
Public Class cField
    Public FldName As String
    Public FldType As SqlDbType
    Public FldCaption As String
    Public FldIsDetailKey As Boolean = False
    Public CurrentValue As Object
    Public OldValue As Object
    Public ViewValue As Object
    Public EditValue As Object
    Public ViewCustomAttributes As String = ""
    Public EditCustomAttributes As String = ""
    Public LinkCustomAttributes As String = ""
    Public HrefValue As String = ""
    Public TooltipValue As String = ""
    Private m_FormValue As Object
    Private m_QueryStringValue As Object
    Private m_DbValue As Object

    Public Sub New(ByVal Name As String, ByVal Type As SqlDbType)
        FldName = Name
        FldType = Type
    End Sub

    ' Posted value (also the current value)
    Public Property FormValue() As Object
        Get
            Return m_FormValue
        End Get
        Set(ByVal v As Object)
            m_FormValue = v
            CurrentValue = v
        End Set
    End Property

    ' Query string value (also the current value)
    Public Property QueryStringValue() As Object
        Get
            Return m_QueryStringValue
        End Get
        Set(ByVal v As Object)
            m_QueryStringValue = v
            CurrentValue = v
        End Set
    End Property

    ' Database value (also the current value)
    Public Property DbValue() As Object
        Get
            Return m_DbValue
        End Get
        Set(ByVal v As Object)
            m_DbValue = v
            CurrentValue = v
        End Set
    End Property

    '
    ' Put the value (the default where it is empty) into the row under the field's name, unless skipped
    '
    Public Sub SetDbValue(ByVal Rs As OrderedDictionary, ByVal Value As Object, ByVal DefaultValue As Object, ByVal Skip As Boolean)
        If Skip Then Exit Sub
        If ew_Empty(Value) Then Value = DefaultValue
        Rs(FldName) = Value
    End Sub
End Class

'
' Connection to the database (connection string "Travel_System_Centralized" in web.config)
'
Public Class cConnection
    Private Conn As SqlClient.SqlConnection
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("Travel_System_Centralized").ConnectionString
    Private TempConn As SqlClient.SqlConnection
    Private TempDataReader As SqlClient.SqlDataReader

    Public Sub New()
        Conn = New SqlClient.SqlConnection(ConnectionString)
        Conn.Open()
    End Sub

    '
    ' Command on the connection
    '
    Public Function GetCommand(ByVal Sql As String) As SqlClient.SqlCommand
        Return New SqlClient.SqlCommand(Sql, Conn)
    End Function

    '
    ' Temporary data reader, on a connection of its own (closes the last one first)
    '
    Public Function GetTempDataReader(ByVal Sql As String) As SqlClient.SqlDataReader
        CloseTempDataReader()
        If TempConn Is Nothing Then
            TempConn = New SqlClient.SqlConnection(ConnectionString)
            TempConn.Open()
        End If
        TempDataReader = New SqlClient.SqlCommand(Sql, TempConn).ExecuteReader()
        Return TempDataReader
    End Function

    Public Sub CloseTempDataReader()
        If TempDataReader IsNot Nothing Then TempDataReader.Close()
        TempDataReader = Nothing
    End Sub

    '
    ' Rows of a query, each an OrderedDictionary of its columns in order
    '
    Public Function GetRows(ByVal Sql As String) As ArrayList
        Dim Rows As New ArrayList
        Using dr As SqlClient.SqlDataReader = GetCommand(Sql).ExecuteReader()
            While dr.Read()
                Rows.Add(GetRow(dr))
            End While
        End Using
        Return Rows
    End Function

    '
    ' Current row of a data reader by column name (Nothing for no reader or no rows)
    '
    Public Function GetRow(ByVal dr As SqlClient.SqlDataReader) As OrderedDictionary
        If dr Is Nothing OrElse Not dr.HasRows Then Return Nothing
        Dim Row As New OrderedDictionary
        For i As Integer = 0 To dr.FieldCount - 1
            Row(dr.GetName(i)) = dr(i)
        Next
        Return Row
    End Function

    '
    ' ID of the last row inserted on this connection
    '
    Public Function GetLastInsertId() As Object
        Return GetCommand("SELECT @@IDENTITY").ExecuteScalar()
    End Function

    '
    ' Close the connections (safe to call again)
    '
    Public Sub Dispose()
        CloseTempDataReader()
        If TempConn IsNot Nothing Then TempConn.Dispose()
        Conn.Dispose()
    End Sub
End Class

'
' Posted form
'
Public Class cFormObj

    ' Row index of a multi-row form (0 for a single row)
    Public Index As Integer = 0

    Public Function GetValue(ByVal Name As String) As String
        Return HttpContext.Current.Request.Form(Name)
    End Function

    Public Function HasValue(ByVal Name As String) As Boolean
        Return HttpContext.Current.Request.Form(Name) IsNot Nothing
    End Function
End Class

'
' Language phrases
'
Public Class cLanguage
    Private Shared ReadOnly Phrases As New Dictionary(Of String, String) From {
        {"NoRecord", "No records found"},
        {"AddSuccess", "Add succeeded"},
        {"InsertCancelled", "Insert cancelled"},
        {"PleaseSelect", "Please select"},
        {"EnterRequiredField", "Please enter required field"},
        {"UserLanguageID", "User Language ID"},
        {"CompanyID", "Company"},
        {"LanguageCode", "Language Code"},
        {"UserID", "User"},
        {"UserID_Add", "Added By"},
        {"Date_Add", "Date Added"},
        {"UserID_Edit", "Edited By"},
        {"Date_Edit", "Date Edited"}}

    Public Sub New(ByVal APage As AspNetMakerPage)
    End Sub

    Public Function Phrase(ByVal Id As String) As String
        Return Phrases(Id)
    End Function
End Class

'
' Advanced security: sign-in from the remembered-login cookie, user level and table permissions
'
Public Class cAdvancedSecurity

    ' User level of the administrator, who may do everything
    Public Const AdminUserLevel As Integer = -1

    ' Bit of [dbo].[UserLevelPermissions].[Permission] that allows adding
    Public Const AllowAdd As Integer = 1

    Private m_Page As AspNetMakerPage
    Private m_UserLevel As Integer = 0
    Private m_Permission As Integer = 0
    Private m_UserID As Object

    Public Sub New(ByVal APage As AspNetMakerPage)
        m_Page = APage
    End Sub

    ' Signed in: the session holds the user's ID
    Public Function IsLoggedIn() As Boolean
        Return ew_NotEmpty(ew_Session("Travel_System_Centralized_Status_UserID"))
    End Function

    Public Function IsAdmin() As Boolean
        Return IsLoggedIn() AndAlso m_UserLevel = AdminUserLevel
    End Function

    '
    ' Sign in from the remembered-login cookie (Username, Password)
    '
    Public Function AutoLogin() As Boolean
        Dim Cookie As HttpCookie = HttpContext.Current.Request.Cookies("Travel_System_Centralized")
        If Cookie Is Nothing Then Return False
        Dim Cmd As SqlClient.SqlCommand = m_Page.Conn.GetCommand("SELECT [UserID] FROM [dbo].[Users] WHERE [UserName] = @UserName AND [Password] = @Password")
        Cmd.Parameters.Add("@UserName", SqlDbType.NVarChar).Value = Convert.ToString(Cookie("Username"))
        Cmd.Parameters.Add("@Password", SqlDbType.NVarChar).Value = Convert.ToString(Cookie("Password"))
        Dim UserID As Object = Cmd.ExecuteScalar()
        If UserID Is Nothing Then Return False
        ew_Session("Travel_System_Centralized_Status_UserID") = UserID
        Return True
    End Function

    '
    ' Keep the requested URL for the login page
    '
    Public Sub SaveLastUrl()
        ew_Session("Travel_System_Centralized_LastUrl") = HttpContext.Current.Request.RawUrl
    End Sub

    '
    ' Load the signed-in user's level and that level's permissions on the table
    '
    Public Sub LoadCurrentUserLevel(ByVal Table As String)
        m_UserLevel = 0
        m_Permission = 0
        If Not IsLoggedIn() Then Exit Sub
        Dim Cmd As SqlClient.SqlCommand = m_Page.Conn.GetCommand("SELECT u.[UserLevel], p.[Permission] FROM [dbo].[Users] u LEFT JOIN [dbo].[UserLevelPermissions] p ON p.[UserLevelID] = u.[UserLevel] AND p.[TableName] = @TableName WHERE u.[UserID] = @UserID")
        Cmd.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = Table
        Cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = ew_Session("Travel_System_Centralized_Status_UserID")
        Using dr As SqlClient.SqlDataReader = Cmd.ExecuteReader()
            If dr.Read() Then
                m_UserLevel = Convert.ToInt32(dr("UserLevel"))
                If Not IsDBNull(dr("Permission")) Then m_Permission = Convert.ToInt32(dr("Permission"))
            End If
        End Using
    End Sub

    Public ReadOnly Property CanAdd() As Boolean
        Get
            Return IsAdmin() OrElse (m_Permission And AllowAdd) = AllowAdd
        End Get
    End Property

    '
    ' Load the signed-in user's ID
    '
    Public Sub LoadUserID()
        m_UserID = ew_Session("Travel_System_Centralized_Status_UserID")
    End Sub

    Public Function CurrentUserID() As Object
        Return m_UserID
    End Function

    ' Table Permission Loading event
    Public Sub TablePermission_Loading()
    End Sub

    ' Table Permission Loaded event
    Public Sub TablePermission_Loaded()
    End Sub

    ' User ID Loading event
    Public Sub UserID_Loading()
    End Sub

    ' User ID Loaded event
    Public Sub UserID_Loaded()
    End Sub
End Class
