Option Strict On
Option Explicit On


Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class Website

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.Terminal.WebControls.Website", GetType(Website).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property IXRORIOFlagTextBox_ToolTip() As String
            Get
                Return ResourceManager.GetString("IXRORIOFlagTextBox_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_All() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_All", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_FieldListBoxTooltip() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_FieldListBoxTooltip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_GotoFirst() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_GotoFirst", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_GotoLast() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_GotoLast", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_GotoNext() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_GotoNext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_GotoPrevious() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_GotoPrevious", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_Searchbox() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_Searchbox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_SearchboxDelete() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_SearchboxDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_SortDown() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_SortDown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_Pager_SortUp() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_Pager_SortUp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_PagerCount() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_PagerCount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IXRORIOListData_PagerFrom() As String
            Get
                Return ResourceManager.GetString("IXRORIOListData_PagerFrom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Effectiv_Assigned() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Effectiv_Assigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Effectiv_Label() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Effectiv_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_ALL() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_ALL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_ALLALLOW() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_ALLALLOW", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_ALLDENIED() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_ALLDENIED", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_Client() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_Client", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_Reports() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_Reports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_Server() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_Server", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_System() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_System", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_User() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_AccessRights_Group_UserOptions() As String
            Get
                Return ResourceManager.GetString("Web_AccessRights_Group_UserOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Add_UserToGroup_ToolTip() As String
            Get
                Return ResourceManager.GetString("Web_Add_UserToGroup_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Abort() As String
            Get
                Return ResourceManager.GetString("Web_Button_Abort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Back() As String
            Get
                Return ResourceManager.GetString("Web_Button_Back", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Cancel() As String
            Get
                Return ResourceManager.GetString("Web_Button_Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Delete() As String
            Get
                Return ResourceManager.GetString("Web_Button_Delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_New() As String
            Get
                Return ResourceManager.GetString("Web_Button_New", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_No() As String
            Get
                Return ResourceManager.GetString("Web_Button_No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_OK() As String
            Get
                Return ResourceManager.GetString("Web_Button_OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Save() As String
            Get
                Return ResourceManager.GetString("Web_Button_Save", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Button_Yes() As String
            Get
                Return ResourceManager.GetString("Web_Button_Yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Compnay() As String
            Get
                Return ResourceManager.GetString("Web_Compnay", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Email() As String
            Get
                Return ResourceManager.GetString("Web_Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Group() As String
            Get
                Return ResourceManager.GetString("Web_Group", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_ClientDisableItem() As String
            Get
                Return ResourceManager.GetString("Web_Header_ClientDisableItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_ClientListLabel() As String
            Get
                Return ResourceManager.GetString("Web_Header_ClientListLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_LogoffLinkText() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_LogoffLinkText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_LogonLinkText() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_LogonLinkText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_LogonText() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_LogonText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_OptionsToolTip() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_OptionsToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_PageTitle() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_PageTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_SubTitle() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_SubTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_Logon_Title() As String
            Get
                Return ResourceManager.GetString("Web_Header_Logon_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameAccessRules() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameAccessRules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameGroups() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameInfo() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameMandanten() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameMandanten", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameReports() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameServer() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameSettings() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameStart() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameStart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_TabNameUser() As String
            Get
                Return ResourceManager.GetString("Web_Header_TabNameUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_UserWelcomeDayText() As String
            Get
                Return ResourceManager.GetString("Web_Header_UserWelcomeDayText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_UserWelcomeEveningText() As String
            Get
                Return ResourceManager.GetString("Web_Header_UserWelcomeEveningText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Header_UserWelcomeMorningText() As String
            Get
                Return ResourceManager.GetString("Web_Header_UserWelcomeMorningText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_List_Tooltip_Letter() As String
            Get
                Return ResourceManager.GetString("Web_List_Tooltip_Letter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_List_Tooltip_PageSize() As String
            Get
                Return ResourceManager.GetString("Web_List_Tooltip_PageSize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_List_Tooltip_PageSizeItem() As String
            Get
                Return ResourceManager.GetString("Web_List_Tooltip_PageSizeItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_FailedMsg() As String
            Get
                Return ResourceManager.GetString("Web_Logon_FailedMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_LanguageLabel() As String
            Get
                Return ResourceManager.GetString("Web_Logon_LanguageLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_LogonButton() As String
            Get
                Return ResourceManager.GetString("Web_Logon_LogonButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_PasswordLabel() As String
            Get
                Return ResourceManager.GetString("Web_Logon_PasswordLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_SaveUserDataLabel() As String
            Get
                Return ResourceManager.GetString("Web_Logon_SaveUserDataLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_Title() As String
            Get
                Return ResourceManager.GetString("Web_Logon_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_TitleText() As String
            Get
                Return ResourceManager.GetString("Web_Logon_TitleText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_UserNameLabel() As String
            Get
                Return ResourceManager.GetString("Web_Logon_UserNameLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_Validation_Password() As String
            Get
                Return ResourceManager.GetString("Web_Logon_Validation_Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Logon_Validation_Username() As String
            Get
                Return ResourceManager.GetString("Web_Logon_Validation_Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_No() As String
            Get
                Return ResourceManager.GetString("Web_No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_AccessDeniedBodyText() As String
            Get
                Return ResourceManager.GetString("Web_Page_AccessDeniedBodyText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_AccessDeniedHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_AccessDeniedHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_AccessDeniedHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_AccessDeniedHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_AccessRolesHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_AccessRolesHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_AccessRolesHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_AccessRolesHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AccessRights_ComboLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AccessRights_ComboLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AccessRights_Description() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AccessRights_Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AccessRights_SubTitle() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AccessRights_SubTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AccessRights_Title() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AccessRights_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AddMemberof_Button() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AddMemberof_Button", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AddMemberof_Text() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AddMemberof_Text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_AddMemberof_Title() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_AddMemberof_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_DeleteMessagebox() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_DeleteMessagebox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_GroupTitle_GroupData() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_GroupTitle_GroupData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Label_GroupDesc() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Label_GroupDesc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Label_GroupName() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Label_GroupName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Memberof_MsgboxDelete_Text() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Memberof_MsgboxDelete_Text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Memberof_MsgboxDelete_Title() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Memberof_MsgboxDelete_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Memberof_Text() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Memberof_Text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Memberof_Title() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Memberof_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_MsgboxDelete_Text() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_MsgboxDelete_Text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_MsgboxDelete_Title() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_MsgboxDelete_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Tab_AccessRights() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Tab_AccessRights", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Tab_General() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Tab_General", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Tab_MemeberShip() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Tab_MemeberShip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Validation_GroupName() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Validation_GroupName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_Group_Validation_GroupNameExists() As String
            Get
                Return ResourceManager.GetString("Web_Page_Group_Validation_GroupNameExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_GroupHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_GroupHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_GroupHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_GroupHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_InfoHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_InfoHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_InfoHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_InfoHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_InfoReports() As String
            Get
                Return ResourceManager.GetString("Web_Page_InfoReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_InputRequiredText() As String
            Get
                Return ResourceManager.GetString("Web_Page_InputRequiredText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_MandantHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_MandantHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_MandantHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_MandantHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameAccessDenied() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameAccessDenied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameAccessRoles() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameAccessRoles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameGroup() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameMandant() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameMandant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameReports() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameSelectMenu() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameSelectMenu", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameServer() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameSettings() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_NameUser() As String
            Get
                Return ResourceManager.GetString("Web_Page_NameUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_ReportsHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_ReportsHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_ReportsHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_ReportsHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_SelectMenuHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_SelectMenuHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_SelectMenuHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_SelectMenuHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_ServerHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_ServerHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_ServerHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_ServerHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_SettingsHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_SettingsHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_SettingsHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_SettingsHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_User_Tab_AccessRights() As String
            Get
                Return ResourceManager.GetString("Web_Page_User_Tab_AccessRights", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_User_Tab_General() As String
            Get
                Return ResourceManager.GetString("Web_Page_User_Tab_General", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_User_Tab_MemeberShip() As String
            Get
                Return ResourceManager.GetString("Web_Page_User_Tab_MemeberShip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_AccessSet_Allow() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_AccessSet_Allow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_AccessSet_Denied() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_AccessSet_Denied", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_AccessSet_NotSet() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_AccessSet_NotSet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_Description() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_GroupCanNotDelete() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_GroupCanNotDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_GroupCanNotEdit() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_GroupCanNotEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_GroupNormal() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_GroupNormal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_GroupSystem() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_GroupSystem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserGroups_ListItem_Type() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserGroups_ListItem_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_CompanyLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_CompanyLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_EmailLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_EmailLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_GroupBoxOverview() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_GroupBoxOverview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_GroupBoxSettings() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_GroupBoxSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_MandantAccess() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_MandantAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_MemberOfGroup() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_MemberOfGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_NameLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_NameLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_EmptyReenterPass() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_EmptyReenterPass", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_LowerUpper() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_LowerUpper", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_NotKomplexNumber() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_NotKomplexNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_ReenterNotMatcher1() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_ReenterNotMatcher1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_SpaceNotAllowed() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_SpaceNotAllowed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordCheck_toShort() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordCheck_toShort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordInfo_MinLength() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordInfo_MinLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordInfo_Number() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordInfo_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordInfo_UpLower() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordInfo_UpLower", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_PasswordReenterLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_PasswordReenterLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOption_UserLabel() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOption_UserLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOptionsHeaderSubText() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOptionsHeaderSubText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserOptionsHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserOptionsHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_UserSubHeaderText() As String
            Get
                Return ResourceManager.GetString("Web_Page_UserSubHeaderText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Page_ValSummaryHeader() As String
            Get
                Return ResourceManager.GetString("Web_Page_ValSummaryHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Phone() As String
            Get
                Return ResourceManager.GetString("Web_Phone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Surname() As String
            Get
                Return ResourceManager.GetString("Web_Surname", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_User() As String
            Get
                Return ResourceManager.GetString("Web_User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_UserList_Select_Company() As String
            Get
                Return ResourceManager.GetString("Web_UserList_Select_Company", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_UserList_Select_Email() As String
            Get
                Return ResourceManager.GetString("Web_UserList_Select_Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_UserList_Select_Name() As String
            Get
                Return ResourceManager.GetString("Web_UserList_Select_Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_UserList_Select_User() As String
            Get
                Return ResourceManager.GetString("Web_UserList_Select_User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web_Yes() As String
            Get
                Return ResourceManager.GetString("Web_Yes", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
