' Two independent pieces: a web panel that shows itself only when the request's host header
' matches a configured host, and a per-locale table that maps Windows key codes to key data for
' another keyboard. The panel decides its visibility once, during initialization, from the
' incoming request. The key table answers lookups with a zero-code default when a key is not in
' the table.
Imports System.Web.UI
Imports System.Windows.Forms

<ToolboxData("<{0}:HostPanel VisibleHost="" runat=server></{0}:HostPanel>")> _
Public Class HostPanel : Inherits WebControls.Panel

    Public Sub New()
        VisibleHost = ""
    End Sub

    Public Property VisibleHost As String

    ''' <summary>
    ''' Visibility is set before the base OnInit runs. An empty VisibleHost shows the panel on any
    ''' host, and a missing host header always hides it. For example, a VisibleHost of "Gateway" and
    ''' a header of "gateway" match, because the comparison ignores case.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        Dim s As String = ""
        If Context IsNot Nothing Then
            If Context.Request IsNot Nothing AndAlso Context.Request.ServerVariables IsNot Nothing Then
                s = Context.Request.ServerVariables("HTTP_HOST")
            End If
        End If
        If Not String.IsNullOrEmpty(s) AndAlso
            (String.IsNullOrEmpty(VisibleHost) OrElse VisibleHost.Equals(s, StringComparison.InvariantCultureIgnoreCase)) Then
            Visible = True
        Else
            Visible = False
        End If
        MyBase.OnInit(e)
    End Sub
End Class

Public Class KeyMapItem
    Public Sub New(NLcid As Integer)
        _Lcid = NLcid
        _KeyCodeList = New Dictionary(Of Keys, KeyMapItemData)
    End Sub
    ''' <summary>
    ''' The initializer value is always replaced, since the only constructor assigns NLcid after
    ''' field initializers run.
    ''' </summary>
    Private _Lcid As Integer = 1033
    Public ReadOnly Property Lcid As Integer
        Get
            Return _Lcid
        End Get
    End Property
    Private _KeyCodeList As Dictionary(Of Keys, KeyMapItemData)
    Public ReadOnly Property KeyCodeList As Dictionary(Of Keys, KeyMapItemData)
        Get
            Return _KeyCodeList
        End Get
    End Property
    Public Function GetKeyvalue(ByVal Keycode As Keys) As KeyMapItemData
        Dim result As KeyMapItemData
        If _KeyCodeList.ContainsKey(Keycode) Then
            result = _KeyCodeList(Keycode)
        Else
            ' An unmapped key returns RealKeyCode 0 with IsExtended False, and its sequence arrays
            ' are Nothing. A key explicitly mapped to code 0 looks the same to callers.
            result = New KeyMapItemData() With {.RealKeyCode = 0, .IsExtended = False}
        End If
        Return result
    End Function
    Public Overrides Function ToString() As String
        Dim builder = New System.Text.StringBuilder
        For Each keycode As Keys In _KeyCodeList.Keys
            Dim item = _KeyCodeList(keycode)
            builder.AppendLine("Key Win Code " & keycode.ToString() & " map to KVM Keycode " & item.RealKeyCode.ToString() & " Is extended flag " & item.IsExtended)
        Next
        Return builder.ToString()
    End Function
    Public Structure KeyMapItemData
        Public IndexKeyCode As Integer
        Public RealKeyCode As Integer
        Public IsExtended As Boolean
        Public IsSequence As Boolean
        Public SeqDownKeyCode() As Integer
        Public SeqDownKeyFlags() As Integer
        Public SeqUpKeyCode() As Integer
        Public SeqUpKeyFlags() As Integer
        ''' <summary>
        ''' Only the real code and extended flag are printed; the sequence fields are left out.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim builder = New System.Text.StringBuilder
            builder.AppendLine("Real KVM Keycode " & RealKeyCode.ToString() & " Is extended flag " & IsExtended)
            Return builder.ToString()
        End Function
    End Structure
End Class
