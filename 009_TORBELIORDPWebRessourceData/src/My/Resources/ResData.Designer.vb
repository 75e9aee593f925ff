Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ResData
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TORBELIO.RDPWeb.RessourceData.ResData", GetType(ResData).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Control_Cpatcha_Error1() As String
            Get
                Return ResourceManager.GetString("Control_Cpatcha_Error1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Control_Cpatcha_Error2() As String
            Get
                Return ResourceManager.GetString("Control_Cpatcha_Error2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Control_Cpatcha_Error3() As String
            Get
                Return ResourceManager.GetString("Control_Cpatcha_Error3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Control_Cpatcha_InputText() As String
            Get
                Return ResourceManager.GetString("Control_Cpatcha_InputText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1091() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1091", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1092() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1092", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1093() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1093", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1094() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1094", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1095() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1095", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Code1096() As String
            Get
                Return ResourceManager.GetString("DeniedText_Code1096", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Deactive() As String
            Get
                Return ResourceManager.GetString("DeniedText_Deactive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_locked() As String
            Get
                Return ResourceManager.GetString("DeniedText_locked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_max_logon() As String
            Get
                Return ResourceManager.GetString("DeniedText_max_logon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_NoServerFound() As String
            Get
                Return ResourceManager.GetString("DeniedText_NoServerFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_NotAllowed() As String
            Get
                Return ResourceManager.GetString("DeniedText_NotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_NovalidateLicense() As String
            Get
                Return ResourceManager.GetString("DeniedText_NovalidateLicense", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_timeout() As String
            Get
                Return ResourceManager.GetString("DeniedText_timeout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_timeout_hour() As String
            Get
                Return ResourceManager.GetString("DeniedText_timeout_hour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_timestart() As String
            Get
                Return ResourceManager.GetString("DeniedText_timestart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_timestart_hour() As String
            Get
                Return ResourceManager.GetString("DeniedText_timestart_hour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_TokenFail() As String
            Get
                Return ResourceManager.GetString("DeniedText_TokenFail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_TokenSystemError() As String
            Get
                Return ResourceManager.GetString("DeniedText_TokenSystemError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_TokenWrongData() As String
            Get
                Return ResourceManager.GetString("DeniedText_TokenWrongData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_UserLocked() As String
            Get
                Return ResourceManager.GetString("DeniedText_UserLocked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_WartungsModus_DefaultText() As String
            Get
                Return ResourceManager.GetString("DeniedText_WartungsModus_DefaultText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_Weekend() As String
            Get
                Return ResourceManager.GetString("DeniedText_Weekend", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_WrongPass() As String
            Get
                Return ResourceManager.GetString("DeniedText_WrongPass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_WrongToken() As String
            Get
                Return ResourceManager.GetString("DeniedText_WrongToken", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeniedText_WrongToken2() As String
            Get
                Return ResourceManager.GetString("DeniedText_WrongToken2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Empty() As String
            Get
                Return ResourceManager.GetString("Empty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_CanChange() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_CanChange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PassLenght() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PassLenght", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PassMode1() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PassMode1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PassMode2() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PassMode2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PassMode3() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PassMode3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordLength() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordLength", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordMode1() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordMode1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordMode2() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordMode2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordMode3() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordMode3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordRetry() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordRetry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_PasswordSave() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_PasswordSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_Retry() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_Retry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_Title() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Error_TitleSave() As String
            Get
                Return ResourceManager.GetString("Page_Account_Error_TitleSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Label_Password() As String
            Get
                Return ResourceManager.GetString("Page_Account_Label_Password", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Label_PasswordConfirmation() As String
            Get
                Return ResourceManager.GetString("Page_Account_Label_PasswordConfirmation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_PageTitle() As String
            Get
                Return ResourceManager.GetString("Page_Account_PageTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_PasswordSave() As String
            Get
                Return ResourceManager.GetString("Page_Account_PasswordSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Text_Head() As String
            Get
                Return ResourceManager.GetString("Page_Account_Text_Head", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Text_Passchange() As String
            Get
                Return ResourceManager.GetString("Page_Account_Text_Passchange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Text_PassNotchange() As String
            Get
                Return ResourceManager.GetString("Page_Account_Text_PassNotchange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_Title() As String
            Get
                Return ResourceManager.GetString("Page_Account_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_ValueName_Company() As String
            Get
                Return ResourceManager.GetString("Page_Account_ValueName_Company", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_ValueName_Email() As String
            Get
                Return ResourceManager.GetString("Page_Account_ValueName_Email", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_ValueName_Name() As String
            Get
                Return ResourceManager.GetString("Page_Account_ValueName_Name", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Account_ValueName_User() As String
            Get
                Return ResourceManager.GetString("Page_Account_ValueName_User", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Connect_Error1() As String
            Get
                Return ResourceManager.GetString("Page_Default_Connect_Error1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Connect_ErrorTitle() As String
            Get
                Return ResourceManager.GetString("Page_Default_Connect_ErrorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Left_Title() As String
            Get
                Return ResourceManager.GetString("Page_Default_Left_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Msgbox_CloseButton() As String
            Get
                Return ResourceManager.GetString("Page_Default_Msgbox_CloseButton", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_NoDataInList() As String
            Get
                Return ResourceManager.GetString("Page_Default_NoDataInList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_OpenInNewWindow() As String
            Get
                Return ResourceManager.GetString("Page_Default_OpenInNewWindow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Right_ButtonRessource() As String
            Get
                Return ResourceManager.GetString("Page_Default_Right_ButtonRessource", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Right_DescNoSelect() As String
            Get
                Return ResourceManager.GetString("Page_Default_Right_DescNoSelect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Right_DescSelect() As String
            Get
                Return ResourceManager.GetString("Page_Default_Right_DescSelect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Right_TitleNoSelect() As String
            Get
                Return ResourceManager.GetString("Page_Default_Right_TitleNoSelect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Default_Right_TitleSelect() As String
            Get
                Return ResourceManager.GetString("Page_Default_Right_TitleSelect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Account() As String
            Get
                Return ResourceManager.GetString("Page_Global_Account", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Account_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Account_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_AccountUserName() As String
            Get
                Return ResourceManager.GetString("Page_Global_AccountUserName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_DownloadClient() As String
            Get
                Return ResourceManager.GetString("Page_Global_DownloadClient", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_DownloadClient_tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_DownloadClient_tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Help() As String
            Get
                Return ResourceManager.GetString("Page_Global_Help", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Help_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Help_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_LanguageItem_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_LanguageItem_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_LanguageSelected_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_LanguageSelected_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Login() As String
            Get
                Return ResourceManager.GetString("Page_Global_Login", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Login_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Login_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Logoff() As String
            Get
                Return ResourceManager.GetString("Page_Global_Logoff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Logoff_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Logoff_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Navigator_Back() As String
            Get
                Return ResourceManager.GetString("Page_Global_Navigator_Back", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Navigator_Forward() As String
            Get
                Return ResourceManager.GetString("Page_Global_Navigator_Forward", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Serverlist() As String
            Get
                Return ResourceManager.GetString("Page_Global_Serverlist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Serverlist_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Serverlist_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Support() As String
            Get
                Return ResourceManager.GetString("Page_Global_Support", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Global_Support_Tip() As String
            Get
                Return ResourceManager.GetString("Page_Global_Support_Tip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Help_Title() As String
            Get
                Return ResourceManager.GetString("Page_Help_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Hinweis_Title() As String
            Get
                Return ResourceManager.GetString("Page_Hinweis_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_IllegalInput() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_IllegalInput", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_LicenseTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_LicenseTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_LoginTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_LoginTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_PasswordEmpty() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_PasswordEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_TokenEmpty() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_TokenEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_TokenMail() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_TokenMail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_TokenSave() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_TokenSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_TokenTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_TokenTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_TokenWrong() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_TokenWrong", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Error_UsernameEmpty() As String
            Get
                Return ResourceManager.GetString("Page_Login_Error_UsernameEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_ButtonLogon() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_ButtonLogon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_ButtonToken() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_ButtonToken", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_ButtonTokenCancel() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_ButtonTokenCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_CheckLogon() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_CheckLogon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_Password() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_Password", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Input_UserName() As String
            Get
                Return ResourceManager.GetString("Page_Login_Input_UserName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_InputToken_Label() As String
            Get
                Return ResourceManager.GetString("Page_Login_InputToken_Label", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_HelpDesc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_HelpDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_HelpTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_HelpTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_LogonDesc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_LogonDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_LogonTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_LogonTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_PasswordForgetDesc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_PasswordForgetDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_PasswordForgetTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_PasswordForgetTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_SupportDesc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_SupportDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Left_Item_SupportTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Left_Item_SupportTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_LeftTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_LeftTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Middle_Desc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Middle_Desc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Middle_Title() As String
            Get
                Return ResourceManager.GetString("Page_Login_Middle_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Middle_TokenDesc() As String
            Get
                Return ResourceManager.GetString("Page_Login_Middle_TokenDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Middle_TokenTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_Middle_TokenTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_PageTitle() As String
            Get
                Return ResourceManager.GetString("Page_Login_PageTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Title() As String
            Get
                Return ResourceManager.GetString("Page_Login_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Token_TimerMinute() As String
            Get
                Return ResourceManager.GetString("Page_Login_Token_TimerMinute", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Token_TimerSeconds() As String
            Get
                Return ResourceManager.GetString("Page_Login_Token_TimerSeconds", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_Token_TimerText() As String
            Get
                Return ResourceManager.GetString("Page_Login_Token_TimerText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Login_TxtPassSend() As String
            Get
                Return ResourceManager.GetString("Page_Login_TxtPassSend", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_ErrorSession1() As String
            Get
                Return ResourceManager.GetString("Page_Remote_ErrorSession1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_Click_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_Click_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_Click_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_Click_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_DblClick_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_DblClick_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_DblClick_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_DblClick_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MidClick_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MidClick_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MidClick_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MidClick_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MouseLock_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MouseLock_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MouseLock_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MouseLock_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MouseUnLock_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MouseUnLock_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MouseUnLock_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MouseUnLock_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MoveCursor_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MoveCursor_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MoveCursor_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MoveCursor_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MoveScreen_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MoveScreen_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_MoveScreen_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_MoveScreen_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_RightClick_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_RightClick_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_RightClick_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_RightClick_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_ShKeyboard_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_ShKeyboard_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_ShKeyboard_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_ShKeyboard_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Help_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Help_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_BackButton() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_BackButton", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_BrowserType() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_BrowserType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_Cursor() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_Cursor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorDisabled() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorDisabled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorEnabled() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorEnabled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorMenu() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorMenu", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorMenuDisabled() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorMenuDisabled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorMenuEnabled() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorMenuEnabled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorMenuTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorMenuTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_CursorTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_CursorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_EndSession() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_EndSession", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_EndSessionTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_EndSessionTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_EndSessionWin() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_EndSessionWin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_EndSessionWinTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_EndSessionWinTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_Fullscreen() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_Fullscreen", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_FullscreenTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_FullscreenTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_KeySelector() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_KeySelector", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_KeySelectorMenu() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_KeySelectorMenu", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_KeySelectorTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_KeySelectorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_LockSpezialKey() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_LockSpezialKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_LockSpezialKey_Mode1() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_LockSpezialKey_Mode1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_LockSpezialKey_Mode2() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_LockSpezialKey_Mode2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_LockSpezialKeyTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_LockSpezialKeyTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKey() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyItem1() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyItem1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyItem2() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyItem2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyItem3() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyItem3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyItem4() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyItem4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyMenu() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyMenu", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_But_SpezialKeyTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_But_SpezialKeyTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_CloseButton() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_CloseButton", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_SessionTime() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_SessionTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Menu_UserName() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Menu_UserName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Msg_ButtonText_Back() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Msg_ButtonText_Back", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Msg_ButtonText_CloseWindow() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Msg_ButtonText_CloseWindow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Session_End_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Session_End_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Session_End_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Session_End_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_DisconnectServer() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_DisconnectServer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_DisconnectServerTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_DisconnectServerTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_DisconnectUser() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_DisconnectUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_DisconnectUserTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_DisconnectUserTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_SessionBrokenText() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_SessionBrokenText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_SessionBrokenTitle() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_SessionBrokenTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_Text() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Remote_Startup_Msg_Title() As String
            Get
                Return ResourceManager.GetString("Page_Remote_Startup_Msg_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_SendPass_LabelEmail() As String
            Get
                Return ResourceManager.GetString("Page_SendPass_LabelEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_SendPass_LabelUser() As String
            Get
                Return ResourceManager.GetString("Page_SendPass_LabelUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_SendPass_PasswordSend() As String
            Get
                Return ResourceManager.GetString("Page_SendPass_PasswordSend", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_SendPass_TextTitle() As String
            Get
                Return ResourceManager.GetString("Page_SendPass_TextTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_SendPass_Title() As String
            Get
                Return ResourceManager.GetString("Page_SendPass_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_Support_Title() As String
            Get
                Return ResourceManager.GetString("Page_Support_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_UnSupportedBrowser_Desc() As String
            Get
                Return ResourceManager.GetString("Page_UnSupportedBrowser_Desc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_UnSupportedBrowser_Message() As String
            Get
                Return ResourceManager.GetString("Page_UnSupportedBrowser_Message", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_UnSupportedBrowser_SubTitle() As String
            Get
                Return ResourceManager.GetString("Page_UnSupportedBrowser_SubTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_UnSupportedBrowser_SupportMessage() As String
            Get
                Return ResourceManager.GetString("Page_UnSupportedBrowser_SupportMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_UnSupportedBrowser_Title() As String
            Get
                Return ResourceManager.GetString("Page_UnSupportedBrowser_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_WaiterDesc() As String
            Get
                Return ResourceManager.GetString("Page_WaiterDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_WaiterTitle() As String
            Get
                Return ResourceManager.GetString("Page_WaiterTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Page_WaiterTitleService() As String
            Get
                Return ResourceManager.GetString("Page_WaiterTitleService", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Text_No() As String
            Get
                Return ResourceManager.GetString("Text_No", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Text_Yes() As String
            Get
                Return ResourceManager.GetString("Text_Yes", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
