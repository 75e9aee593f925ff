' Wires a jQuery vertical splitter into the page and reports the new left-pane width back to the
' server. On load, the first instance of this type registers the script include and builds the
' splitter setup script from the width and offset settings. It then passes that script to
' RegisterScript subscribers instead of registering it itself. The script's resize handler sends
' "size=<width>" through an ASP.NET client callback, which RaiseCallbackEvent parses to update
' Leftvalue and raise SizeChanged.
Imports System.Web.UI


''' <summary>
''' Use on jquery splitter
''' </summary>
Public Class IXRORIOSplitter
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.ICallbackEventHandler

    Public Delegate Sub SizeChangedEventHandler(ByVal Sender As Object, ByVal NewWidth As Integer)
    Public Delegate Sub RegisterScriptEventHandler(ByVal Sender As Object, ByVal Script As String)

    ''' <summary>
    ''' This event raised when user used browser resize.
    ''' </summary>
    Public Event SizeChanged As SizeChangedEventHandler

    Public Event RegisterScript As RegisterScriptEventHandler

    ''' <summary>
    ''' Script path registered as the client script include under the key JQuerySplitter.
    ''' </summary>
    Private _Scriptfile As String = ""

    Private _leftvalue As Integer = 10

    Private _minleftvalue As Integer = 10

    Private _minrightvalue As Integer = 10

    ''' <summary>
    ''' Only values above zero are written into the script as anchorToWindowOffset.
    ''' </summary>
    Private _WindowOffset As Integer = 0

    Public Sub New()
        MyBase.New("")
    End Sub

    ''' <summary>
    ''' Left empty, so the control writes no HTML; the script targets an element with id
    ''' PageSplitter placed elsewhere on the page.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

    End Sub

    Public Property Leftvalue() As Integer
        Get
            Return _leftvalue
        End Get
        Set(ByVal value As Integer)
            _leftvalue = value
        End Set
    End Property


    Public Property Minleftvalue() As Integer
        Get
            Return _minleftvalue
        End Get
        Set(ByVal value As Integer)
            _minleftvalue = value
        End Set
    End Property

    ''' <summary>
    ''' Min pixel on right 
    ''' </summary>
    Public Property Minrightvalue() As Integer
        Get
            Return _minrightvalue
        End Get
        Set(ByVal value As Integer)
            _minrightvalue = value
        End Set
    End Property


    Public Property Scriptfile() As String
        Get
            Return _Scriptfile
        End Get
        Set(ByVal value As String)
            _Scriptfile = value
        End Set
    End Property

    Private Sub IXRORIOSplitter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The include check also guards the script build, so with several splitters on one page
        ' only the first to load produces a script.
        If Page.ClientScript.IsClientScriptIncludeRegistered(Me.GetType(), "JQuerySplitter") = False Then
            Page.ClientScript.RegisterClientScriptInclude(Me.GetType(), "JQuerySplitter", _Scriptfile)

            Dim sb As New System.Text.StringBuilder

            sb.AppendLine("$(""#PageSplitter"").splitter({")
            sb.AppendLine("type: ""v"",outline: true,")
            ' With the defaults this yields "minLeft: 10, sizeLeft: 10, minRight: 10,", and
            ' because AppendFormat adds no newline, anchorToWindow follows on the same line.
            sb.AppendFormat("minLeft: {0}, sizeLeft: {1}, minRight: {2},", _minleftvalue, Leftvalue, _minrightvalue)
            sb.AppendLine("anchorToWindow: true,")

            If _WindowOffset > 0 Then
                sb.AppendFormat("anchorToWindowOffset: {0},", _WindowOffset)
            End If

            Dim st As System.Text.StringBuilder
            Dim cs As ClientScriptManager = Page.ClientScript
            st = New System.Text.StringBuilder()
            st.Append("function SplitterData(arg, context) {}")
            ' Produces a client call that sends the value of the script variable sendarg to
            ' RaiseCallbackEvent and passes the reply to SplitterData with a null context.
            Dim callBackRef As String = cs.GetCallbackEventReference(Me, "sendarg", "SplitterData", "null")

            sb.AppendLine("resizecallback:function(arg){")
            sb.AppendLine("var sendarg='size='+arg;")
            sb.AppendLine(callBackRef & ";")
            sb.AppendLine("}});")
            ' Defines the client function named as the callback result handler; GetCallbackResult
            ' returns an empty string, so it has nothing to act on.
            sb.Append("function SplitterData(arg, context) {}")

            ' Without a subscriber the built script is not placed on the page and the splitter is
            ' never set up.
            RaiseEvent RegisterScript(Me, sb.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Amount of pixel will consume on the window. Use to resize
    ''' </summary>
    Public Property WindowOffset() As Integer
        Get
            Return _WindowOffset
        End Get
        Set(ByVal value As Integer)
            _WindowOffset = value
        End Set
    End Property

    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Return ""
    End Function

    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent
        If Not String.IsNullOrEmpty(eventArgument) Then
            Dim args As String() = eventArgument.Split(New Char() {"="c})
            If args.Length = 2 Then
                Select Case args(0).ToUpper
                    Case "SIZE"
                        Dim v As Integer

                        ' For "size=250" the split gives {"size","250"}, so Leftvalue becomes 250
                        ' and SizeChanged receives 250; "size=0", "size=abc" or "size=1=2" change
                        ' nothing.
                        If Integer.TryParse(args(1), v) AndAlso v > 0 Then
                            _leftvalue = v
                            RaiseEvent SizeChanged(Me, v)
                        End If
                End Select
            End If
        End If
    End Sub

End Class
