'
' Base of the application's pages
'
Public Class AspNetMaker9_Travel_System_Centralized
    Inherits System.Web.UI.Page

    ' Table objects, shared by the page objects of this request
    Public UserLanguage As cUserLanguage
    Public Users As cUsers

    ' Current page object
    Public CurrentPage As AspNetMakerPage

    '
    ' Page Loading event
    '
    Public Sub Page_Loading()
    End Sub

    '
    ' Page Unloaded event
    '
    Public Sub Page_Unloaded()
    End Sub
End Class

'
' Base of the page objects (one per request)
'
Public Class AspNetMakerPage

    Protected m_ParentPage As AspNetMaker9_Travel_System_Centralized
    Protected m_Page As AspNetMakerPage
    Protected m_PageID As String
    Protected m_PageObjName As String
    Protected m_PageObjTypeName As String
    Protected m_TableName As String
    Protected m_Table As Object

    Public CurrentTable As Object
    Public Language As cLanguage
    Public Conn As cConnection
    Public Security As cAdvancedSecurity
    Public ObjForm As cFormObj
    Public gsFormError As String = ""
    Public sLookupTblFilter As String = ""

    ' Parent page
    Public ReadOnly Property ParentPage() As AspNetMaker9_Travel_System_Centralized
        Get
            Return m_ParentPage
        End Get
    End Property

    ' Table name
    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    ' ID of the signed-in user
    Public Function CurrentUserID() As Object
        Return Security.CurrentUserID()
    End Function
End Class
