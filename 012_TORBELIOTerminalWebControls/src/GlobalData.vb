''' <summary>
''' Exposes the version number of the assembly that contains this class, read from its assembly
''' metadata.
''' </summary>
Friend Class GlobalData

    ''' <summary>
    ''' The version is read once, when the class's shared fields are first initialized.
    ''' </summary>
    Public Shared CurrentVersion As Version = GetType(GlobalData).Assembly.GetName.Version

End Class
