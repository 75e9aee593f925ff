''' <summary>
''' The names of the plug-in's database objects that CheckDataBase looks for (table and stored
''' procedures, as UrlItem calls them) and the object types that IDataBaseAccess.DBObjectExists
''' takes (OBJECTPROPERTY names without their "Is").
''' </summary>
Friend Module DataBaseObjects
    Friend Const DBTABLENAME As String = "PluginUrl"
    Friend Const DBOBJECT_TABLE As String = "Table"
    Friend Const DBOBJECT_STOREDPROCEDURE As String = "Procedure"
    Friend Const DBSPNAME_LOAD As String = "PluginUrl_Get"
    Friend Const DBSPNAME_LOADBYACCESSID As String = "UrlItem_GetByAccessID"
    Friend Const DBSPNAME_DELETE As String = "PluginUrl_Delete"
    Friend Const DBSPNAME_DELETEBYACCESSID As String = "UrlItem_DeleteByAccessID"
    Friend Const DBSPNAME_UPDATE As String = "PluginUrl_Change"
    Friend Const DBSPNAME_INSERT As String = "PluginUrl_New"
End Module
