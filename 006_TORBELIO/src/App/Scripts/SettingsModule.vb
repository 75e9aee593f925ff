Namespace App.Scripts

	<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
	<Global.Microsoft.VisualBasic.HideModuleName()>
	Friend Module SettingsModule

		<Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
		Friend ReadOnly Property Settings() As My.MySettings
			Get
				Return My.MySettings.Default
			End Get
		End Property
	End Module
End Namespace
