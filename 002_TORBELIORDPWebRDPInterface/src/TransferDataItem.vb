''' <summary>
''' Pairs a date with a license count held as an untyped Object.
''' </summary>
Structure TransferDataItem
    Public Datum As Date
    Public LicenseCount As Object
End Structure
