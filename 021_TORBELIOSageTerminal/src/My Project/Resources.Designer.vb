Namespace My.Resources
    ''' <summary>The strings of Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("TORBELIO.SageTerminal.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property AccountNotFoundEntry() As String
            Get
                Return ResourceManager.GetString("AccountNotFoundEntry", Culture)
            End Get
        End Property

        Friend ReadOnly Property AccountNotFoundEntry2() As String
            Get
                Return ResourceManager.GetString("AccountNotFoundEntry2", Culture)
            End Get
        End Property

        Friend ReadOnly Property AccountNotFoundEntry3() As String
            Get
                Return ResourceManager.GetString("AccountNotFoundEntry3", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddedProfile() As String
            Get
                Return ResourceManager.GetString("AddedProfile", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddedUserToLogFileLabel() As String
            Get
                Return ResourceManager.GetString("AddedUserToLogFileLabel", Culture)
            End Get
        End Property

        Friend ReadOnly Property CheckAccountEntry() As String
            Get
                Return ResourceManager.GetString("CheckAccountEntry", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdConfigureText() As String
            Get
                Return ResourceManager.GetString("CmdConfigureText", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdCopyProfileText() As String
            Get
                Return ResourceManager.GetString("CmdCopyProfileText", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdErrorMessageBox() As String
            Get
                Return ResourceManager.GetString("CmdErrorMessageBox", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdErrorMessageBoxTitle() As String
            Get
                Return ResourceManager.GetString("CmdErrorMessageBoxTitle", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdHelpMessageBoxText() As String
            Get
                Return ResourceManager.GetString("CmdHelpMessageBoxText", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdHelpMessageBoxTitle() As String
            Get
                Return ResourceManager.GetString("CmdHelpMessageBoxTitle", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdHelpText() As String
            Get
                Return ResourceManager.GetString("CmdHelpText", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdSilentConfigureText() As String
            Get
                Return ResourceManager.GetString("CmdSilentConfigureText", Culture)
            End Get
        End Property

        Friend ReadOnly Property CmdThetimeText() As String
            Get
                Return ResourceManager.GetString("CmdThetimeText", Culture)
            End Get
        End Property

        Friend ReadOnly Property ConfigurationInfoKey() As String
            Get
                Return ResourceManager.GetString("ConfigurationInfoKey", Culture)
            End Get
        End Property

        Friend ReadOnly Property DateTimeLogFileSafeString() As String
            Get
                Return ResourceManager.GetString("DateTimeLogFileSafeString", Culture)
            End Get
        End Property

        Friend ReadOnly Property DefaultIniFilename() As String
            Get
                Return ResourceManager.GetString("DefaultIniFilename", Culture)
            End Get
        End Property

        Friend ReadOnly Property DefaultLoggFilename() As String
            Get
                Return ResourceManager.GetString("DefaultLoggFilename", Culture)
            End Get
        End Property

        Friend ReadOnly Property GlobalApsConfig() As String
            Get
                Return ResourceManager.GetString("GlobalApsConfig", Culture)
            End Get
        End Property

        Friend ReadOnly Property GlobalLogFile() As String
            Get
                Return ResourceManager.GetString("GlobalLogFile", Culture)
            End Get
        End Property

        Friend ReadOnly Property KeyPrinterPort() As String
            Get
                Return ResourceManager.GetString("KeyPrinterPort", Culture)
            End Get
        End Property

        Friend ReadOnly Property KeyPrinterServer() As String
            Get
                Return ResourceManager.GetString("KeyPrinterServer", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicensOk() As String
            Get
                Return ResourceManager.GetString("LicensOk", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseDaysLeft() As String
            Get
                Return ResourceManager.GetString("LicenseDaysLeft", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseDaysLeftPart2() As String
            Get
                Return ResourceManager.GetString("LicenseDaysLeftPart2", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseExpired() As String
            Get
                Return ResourceManager.GetString("LicenseExpired", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseFailure() As String
            Get
                Return ResourceManager.GetString("LicenseFailure", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseKey() As String
            Get
                Return ResourceManager.GetString("LicenseKey", Culture)
            End Get
        End Property

        Friend ReadOnly Property LicenseProductName() As String
            Get
                Return ResourceManager.GetString("LicenseProductName", Culture)
            End Get
        End Property

        Friend ReadOnly Property LogEndOfLine() As String
            Get
                Return ResourceManager.GetString("LogEndOfLine", Culture)
            End Get
        End Property

        Friend ReadOnly Property MessageCloseAppTitle() As String
            Get
                Return ResourceManager.GetString("MessageCloseAppTitle", Culture)
            End Get
        End Property

        Friend ReadOnly Property MessageErrorMessage() As String
            Get
                Return ResourceManager.GetString("MessageErrorMessage", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrinterAppServerNameToLower() As String
            Get
                Return ResourceManager.GetString("PrinterAppServerNameToLower", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrinterProfileNotSupportedEntry() As String
            Get
                Return ResourceManager.GetString("PrinterProfileNotSupportedEntry", Culture)
            End Get
        End Property

        Friend ReadOnly Property PrinterServerInfoToLower() As String
            Get
                Return ResourceManager.GetString("PrinterServerInfoToLower", Culture)
            End Get
        End Property

        Friend ReadOnly Property ProfilePApsPrinterEntry() As String
            Get
                Return ResourceManager.GetString("ProfilePApsPrinterEntry", Culture)
            End Get
        End Property

        Friend ReadOnly Property ProfilePrinterPortEntry() As String
            Get
                Return ResourceManager.GetString("ProfilePrinterPortEntry", Culture)
            End Get
        End Property

        Friend ReadOnly Property ReadTsProfileForAccount() As String
            Get
                Return ResourceManager.GetString("ReadTsProfileForAccount", Culture)
            End Get
        End Property

        Friend ReadOnly Property SectionApsConfig() As String
            Get
                Return ResourceManager.GetString("SectionApsConfig", Culture)
            End Get
        End Property

        Friend ReadOnly Property SetTsProfileToFalse() As String
            Get
                Return ResourceManager.GetString("SetTsProfileToFalse", Culture)
            End Get
        End Property

        Friend ReadOnly Property SignedOnUserIsMissing() As String
            Get
                Return ResourceManager.GetString("SignedOnUserIsMissing", Culture)
            End Get
        End Property
    End Module
End Namespace
