''' <summary>
''' Carries an optional filter expression string as event data. The constructor or the property sets
''' it, it is read back unchanged, and it stays Nothing when the parameterless constructor is used.
''' </summary>
Public Class FilterCommandEventArgs
    Inherits EventArgs
    ' Fields
    Private _filterExpression As String

    ' Methods
    Public Sub New()
    End Sub

    Public Sub New(ByVal filterExpression As String)
        Me._filterExpression = filterExpression
    End Sub

    ' Properties
    Public Property FilterExpression() As String
        Get
            Return Me._filterExpression
        End Get
        Set(ByVal value As String)
            Me._filterExpression = value
        End Set
    End Property
End Class
