Option Strict On
Option Explicit On

Imports System

Namespace App.Scripts

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")> _
    Friend Class ScriptStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringTable.GetString(93), GetType(ScriptStrings).Assembly)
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

        Friend Shared ReadOnly Property CreateSystemTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(162), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DataBase_baseScript() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(197), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DropSystemTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(236), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FillSystemTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(267), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetCompVersion() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(298), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property String1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(327), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update1_Procedure3() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(342), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update1_Procedure4() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(379), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update1_TermSrvIconStore() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(416), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update1_View1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(465), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update1_View2() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(492), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_AccessByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(519), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_AccessByUserIDTemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(566), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_AppsByServerUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(629), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAllowServerUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(680), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAllowServerUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(745), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAllowServerUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(824), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(903), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_Delete() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(954), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_GetListByUserAndAccessListID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1019), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_GetListByUserAndAccessListIDWithAppData() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1128), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1260), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1325), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_LoadByAccessListAndApp() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1386), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_LoadByUserAndApp() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1483), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalAppsUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1568), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1633), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_APPSDATA() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1676), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_APPSDATAByOrgaID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1737), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1814), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_SERVERDATA() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1871), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_SERVERDATATemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(1936), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update10_TerminalUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2017), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update11_AccessByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2074), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update11_AccessByUserIDTemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2121), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update11_TerminalAllowServerUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2184), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update11_TerminalAllowServerUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2249), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update11_TerminalAllowServerUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2328), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update12_TerminalUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2407), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update12_TerminalUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2450), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update12_TerminalUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2507), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerPortMaps() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2564), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2637), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2702), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2781), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerUser1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2860), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalAllowServerUserUID_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(2927), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3008), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalUser_GetList() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3051), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3110), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update13_TerminalUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3167), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update14_TerminalServer() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3224), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update14_TerminalServer_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3271), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update14_TerminalServer_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3332), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update15_Part1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3393), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update15_Part2() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3422), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update15_Part3() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3451), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update16_TerminalUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3480), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update16_TerminalUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3523), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update16_TerminalUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3580), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_Table() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3637), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TermFlags() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3664), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TermFlags_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3699), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TermFlags_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3748), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TermFlagsView() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3797), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TerminalCom_CreateLicense() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3840), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TerminalCom_Delete() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3907), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TerminalCom_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(3960), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TerminalCom_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4013), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update2_TerminalCom_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4062), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update3_ReportViewSoftwarePerUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4115), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_AccessByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4182), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_AccessByUserIDTemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4227), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_AllowUserFields() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4288), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_AllowUserImageProc1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4335), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_AllowUserImageProc2() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4390), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_TerminalAllowServerUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4445), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update4_TerminalAllowServerUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4522), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update5_GetListTableUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4599), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update5_GetListUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4648), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_AccessByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4687), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_AccessByUserIDTemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4732), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_GetListTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4793), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_GetListTableUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4834), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_PlugInClass() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4883), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_TerminalAllowServerUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4922), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update6_TerminalAllowServerUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(4999), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_Table_SetUserData() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5076), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_Table_TerminalUserProperty() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5127), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalAllowServerUser_GetListDataTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5196), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalServer_GetByIPAddress() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5293), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalServer_GetList() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5368), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalTSGServer_GetByAddress() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5429), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalTSGServer_GetCount() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5506), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUser_GetList() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5575), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUser_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5632), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUser_TokenSystem() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5687), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUser_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5752), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_ByUserAndName() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5807), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_ByUserPropIDName() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5892), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_Delete() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(5983), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_DeleteByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6054), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_GetList() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6141), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_GetListByUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6214), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6299), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6370), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TerminalUserProperty_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6437), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update7_TSGGroup() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6508), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_AccessByUserID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6541), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_AccessByUserIDTemplate() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6586), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Delete() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6647), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6700), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6753), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Part1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6802), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Part2() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6853), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Part3() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6904), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalCom_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(6955), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalServer() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7008), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalServer_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7053), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalServer_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7112), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7171), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_CheckServerLocked() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7220), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_GetListUsedByServerUserIDSessionID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7305), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_GetUnUsedListByServerLocked() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7424), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7529), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7592), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_UpdateUseBySessionID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7655), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_UsedUnlockedBySessionID() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7746), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_UsedUnlockedByUser() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7843), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update8_TerminalUserPool_UsedUnlockedServer() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(7930), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update9_TerminalServer_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8017), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update9_TerminalServer_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8076), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update9_TerminalServer1() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8135), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Update9_TerminalServer2() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8182), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_MandantTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8229), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_Delete() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8278), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_GetList() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8347), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_GetListEnable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8418), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_Insert() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8501), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_Load() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8570), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandant_Update() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8635), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBase1_TerminalMandantMemberTTable() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8704), resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateCompVersion() As String
            Get
                Return ResourceManager.GetString(StringTable.GetString(8783), resourceCulture)
            End Get
        End Property
    End Class
End Namespace
