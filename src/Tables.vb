'
' Table object for [dbo].[UserLanguage]
'
Public Class cUserLanguage
    Private m_Page As AspNetMakerPage

    Public TableVar As String = "UserLanguage"
    Public UseTokenInUrl As Boolean = False
    Public CurrentAction As String = ""
    Public EventCancelled As Boolean = False
    Public SendEmail As Boolean = False
    Public CancelMessage As String = ""
    Public RowType As Integer
    Public CurrentFilter As String = ""

    ' Fields by name
    Private Fields As New Dictionary(Of String, cField)
    Public UserLanguageID As cField = NewField("UserLanguageID", SqlDbType.Int)
    Public CompanyID As cField = NewField("CompanyID", SqlDbType.Int)
    Public LanguageCode As cField = NewField("LanguageCode", SqlDbType.NVarChar)
    Public UserID As cField = NewField("UserID", SqlDbType.Int)
    Public UserID_Add As cField = NewField("UserID_Add", SqlDbType.Int)
    Public Date_Add As cField = NewField("Date_Add", SqlDbType.DateTime)
    Public UserID_Edit As cField = NewField("UserID_Edit", SqlDbType.Int)
    Public Date_Edit As cField = NewField("Date_Edit", SqlDbType.DateTime)

    Public Sub New(ByVal APage As AspNetMakerPage)
        m_Page = APage
        For Each Fld As cField In Fields.Values
            Fld.FldCaption = APage.Language.Phrase(Fld.FldName)
        Next
    End Sub

    Private Function NewField(ByVal Name As String, ByVal Type As SqlDbType) As cField
        Dim Fld As New cField(Name, Type)
        Fields.Add(Name, Fld)
        Return Fld
    End Function

    '
    ' Filter of the row with the current key (the key written only as a number; no row for any other key)
    '
    Public ReadOnly Property KeyFilter() As String
        Get
            Dim lngKey As Long
            If Not Long.TryParse(Convert.ToString(UserLanguageID.CurrentValue), NumberStyles.Integer, CultureInfo.InvariantCulture, lngKey) Then Return "0=1"
            Return "[UserLanguageID] = " & lngKey.ToString(CultureInfo.InvariantCulture)
        End Get
    End Property

    '
    ' SELECT of the table with CurrentFilter as its WHERE
    '
    Public ReadOnly Property SQL() As String
        Get
            Dim sSql As String = "SELECT * FROM [dbo].[UserLanguage]"
            If CurrentFilter <> "" Then sSql &= " WHERE " & CurrentFilter
            Return sSql
        End Get
    End Property

    '
    ' Key kept in the session for the table
    '
    Public Sub SetKey(ByVal Fld As String, ByVal Value As Object)
        ew_Session("Travel_System_Centralized_" & TableVar & "_Key_" & Fld) = Value
    End Sub

    Public Function GetKey(ByVal Fld As String) As Object
        Return ew_Session("Travel_System_Centralized_" & TableVar & "_Key_" & Fld)
    End Function

    '
    ' Return URL kept in the session for the table, else the list page
    '
    Public ReadOnly Property ReturnUrl() As String
        Get
            Dim sUrl As String = Convert.ToString(ew_Session("Travel_System_Centralized_" & TableVar & "_ReturnUrl"))
            If sUrl <> "" Then Return sUrl
            Return "UserLanguagelist.aspx"
        End Get
    End Property

    '
    ' View page of the current row
    '
    Public ReadOnly Property ViewUrl() As String
        Get
            Return "UserLanguageview.aspx?UserLanguageID=" & HttpUtility.UrlEncode(Convert.ToString(UserLanguageID.CurrentValue))
        End Get
    End Property

    '
    ' Reset the fields' attributes
    '
    Public Sub ResetAttrs()
        For Each Fld As cField In Fields.Values
            Fld.ViewCustomAttributes = ""
            Fld.EditCustomAttributes = ""
            Fld.LinkCustomAttributes = ""
        Next
    End Sub

    '
    ' Field titles (the captions) for the inputs
    '
    Public Sub SetupFieldTitles()
        For Each Fld As cField In Fields.Values
            Fld.EditCustomAttributes &= " title=""" & ew_HtmlEncode(Fld.FldCaption) & """"
        Next
    End Sub

    '
    ' INSERT of a row (values as parameters typed as their columns)
    '
    Public Sub Insert(ByVal Rs As OrderedDictionary)
        Dim sNames As String = ""
        Dim sValues As String = ""
        Dim Cmd As SqlClient.SqlCommand = m_Page.Conn.GetCommand("")
        For Each Entry As DictionaryEntry In Rs
            If sNames <> "" Then sNames &= ", " : sValues &= ", "
            sNames &= "[" & Entry.Key & "]"
            sValues &= "@" & Entry.Key
            Cmd.Parameters.Add("@" & Entry.Key, Fields(Entry.Key).FldType).Value = Entry.Value
        Next
        Cmd.CommandText = "INSERT INTO [dbo].[UserLanguage] (" & sNames & ") VALUES (" & sValues & ")"
        Cmd.ExecuteNonQuery()
    End Sub

    ' The table object holds no resources of its own
    Public Sub Dispose()
    End Sub

    ' Row Selecting event
    Public Sub Row_Selecting(ByRef filter As String)
    End Sub

    ' Row Selected event
    Public Sub Row_Selected(ByRef rs As OrderedDictionary)
    End Sub

    ' Row Rendering event
    Public Sub Row_Rendering()
    End Sub

    ' Row Rendered event
    Public Sub Row_Rendered()
    End Sub

    ' Row Inserting event
    Public Function Row_Inserting(ByVal rsold As OrderedDictionary, ByRef rsnew As OrderedDictionary) As Boolean
        Return True
    End Function

    ' Row Inserted event
    Public Sub Row_Inserted(ByVal rsold As OrderedDictionary, ByVal rsnew As OrderedDictionary)
    End Sub
End Class

'
' Table object for [dbo].[Users]
'
Public Class cUsers
    Private m_Page As AspNetMakerPage

    Public Sub New(ByVal APage As AspNetMakerPage)
        m_Page = APage
    End Sub

    '
    ' Limit a WHERE text to the signed-in user's own row, unless the user is the administrator
    '
    Public Function AddUserIDFilter(ByVal sWhere As String) As String
        Dim Security As cAdvancedSecurity = m_Page.Security
        If Not Security.IsLoggedIn() OrElse Security.IsAdmin() Then Return sWhere
        Dim sFilter As String = "[UserID] = " & Convert.ToInt64(Security.CurrentUserID()).ToString(CultureInfo.InvariantCulture)
        If sWhere <> "" Then Return "(" & sWhere & ") AND (" & sFilter & ")"
        Return sFilter
    End Function

    ' The table object holds no resources of its own
    Public Sub Dispose()
    End Sub
End Class
