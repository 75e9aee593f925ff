' A check box that, when its postback event is raised, turns its CommandName and CommandArgument
' into CommandEventArgs. It raises its own Command event with them, then passes the same arguments
' up the control tree. Both values live in ViewState, so once set they survive postbacks.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public NotInheritable Class IXRORIOCheckBox
    Inherits CheckBox
    Implements IPostBackEventHandler
    Public Event Command As CommandEventHandler
    Public Property CommandName() As String
        Get
            ' An unset key reads as String.Empty rather than Nothing, so callers need no null
            ' check.
            If Not Me.ViewState("CommandName") Is Nothing Then
                Return CType(Me.ViewState("CommandName"), String)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            ' Null or empty input removes the key instead of storing an empty value, and the
            ' getter then reports String.Empty again.
            If Not String.IsNullOrEmpty(Value) Then
                Me.ViewState("CommandName") = Value
            Else
                Me.ViewState.Remove("CommandName")
            End If
        End Set
    End Property

    Public Property CommandArgument() As String
        Get
            If Not Me.ViewState("CommandArgument") Is Nothing Then
                Return CType(Me.ViewState("CommandArgument"), String)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Me.ViewState("CommandArgument") = Value
            Else
                Me.ViewState.Remove("CommandArgument")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The eventArgument sent by the client is ignored, and the event data come only from the
    ''' stored properties. Handlers of this control's Command event run before any parent sees the
    ''' bubbled event.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        Dim e As CommandEventArgs
        e = New CommandEventArgs(CommandName, CommandArgument)
        OnCommand(e)
        OnBubbleEvent(Me, e)
    End Sub
    Protected Sub OnCommand(ByVal e As CommandEventArgs)
        RaiseEvent Command(Me, e)
    End Sub
    ''' <summary>
    ''' Forwards the event to the parent chain through RaiseBubbleEvent and returns True, reporting
    ''' it as handled at this level.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal args As EventArgs) As Boolean
        RaiseBubbleEvent(source, args)
        Return True
    End Function
End Class
