' Extends a drop-down list so each item can carry an image URL and the list can be turned into an
' image drop-down by a client-side msDropDown call. On Load it registers the script include once
' per page and hands the generated initialisation script to listeners through RegisterScript. When
' the selection changes it raises a Command event whose argument is formatted from a template. It
' also bubbles the same CommandEventArgs to its parents.
Imports System.Text
Imports System.Web.UI.WebControls

Imports System.Web
Public Class IXRORIOImageDropDownList
    Inherits DropDownList


    Private _Scriptfile As String = ""
    Private _CSSClassName As String = ""
    Private _ScrollOffsetName As String = ""

    Public Event RegisterScript(Sender As Object, Script As String)

    ''' <summary>
    ''' Items with empty text are skipped. When Value is empty it is left unset, so the ListItem
    ''' falls back to its text as the value. The image URL travels in the item's title attribute.
    ''' </summary>
    Public Sub AddItem(ByVal Text As String, ByVal Value As String, ByVal ImageUrl As String)
        If Not String.IsNullOrEmpty(Text) Then
            Dim li As New ListItem
            li.Text = Text
            If Not String.IsNullOrEmpty(Value) Then
                li.Value = Value
            End If
            If Not String.IsNullOrEmpty(ImageUrl) Then
                li.Attributes.Add("title", ImageUrl)
            End If

            Me.Items.Add(li)

        End If
    End Sub


    Public Property CSSClassName() As String
        Get
            Return _CSSClassName
        End Get
        Set(value As String)
            _CSSClassName = value
        End Set
    End Property


    Public Property Scriptfile() As String
        Get
            Return _Scriptfile
        End Get
        Set(value As String)
            _Scriptfile = value
        End Set
    End Property

    ''' <summary>
    ''' Produces a jQuery call on this list's client id. Example: CSSClassName "dd" and
    ''' ScrollOffsetName "wrap" give $("#id").msDropDown({mainCSS:'dd',scrolloffsetel:'wrap'}); with
    ''' both empty, the call has no options.
    ''' </summary>
    Public ReadOnly Property GetScript As String
        Get
            Dim sb As New StringBuilder
            sb.Append("$(""#" & ClientID & """)")
            If Not String.IsNullOrEmpty(_CSSClassName) Or Not String.IsNullOrEmpty(_ScrollOffsetName) Then
                sb.Append(".msDropDown({")
                ' t becomes the comma separator once a first option is written, so the second
                ' option gets a prefix only when needed.
                Dim t As String = ""
                If Not String.IsNullOrEmpty(_CSSClassName) Then
                    sb.Append("mainCSS:'" & _CSSClassName & "'")
                    t = ","
                End If

                If Not String.IsNullOrEmpty(_ScrollOffsetName) Then
                    sb.Append(t & "scrolloffsetel:'" & _ScrollOffsetName & "'")
                    t = ","
                End If

                sb.AppendLine("});")
            Else
                sb.AppendLine(".msDropDown();")
            End If
            Return sb.ToString()

        End Get
    End Property

    Private Sub IXRORIOImageDropDownList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The include is keyed "JQueryImageList" under this control's type. On a page with several
        ' lists, only the first one to load registers it and raises RegisterScript; the others
        ' raise nothing.
        If Not String.IsNullOrEmpty(_Scriptfile) Then
            If Not Me.Page.ClientScript.IsClientScriptIncludeRegistered("JQueryImageList") Then
                Page.ClientScript.RegisterClientScriptInclude(Me.GetType(), "JQueryImageList", _Scriptfile)
                RaiseEvent RegisterScript(Me, GetScript)
            End If

        End If
    End Sub

    Public Event Command As CommandEventHandler


    ''' <summary>
    ''' Setting null or empty removes the key, so the getter returns an empty string without one
    ''' being stored in ViewState.
    ''' </summary>
    Public Property CommandArgTemplate As String
        Get
            If Not ViewState("CommandArgTemplate") Is Nothing Then
                Return CType(ViewState("CommandArgTemplate"), String)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                ViewState("CommandArgTemplate") = value
            Else
                ViewState.Remove("CommandArgTemplate")
            End If
        End Set
    End Property

    Public Property CommandName As String
        Get
            If Not ViewState("CommandName") Is Nothing Then
                Return CType(ViewState("CommandName"), String)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                ViewState("CommandName") = value
            Else
                ViewState.Remove("CommandName")
            End If
        End Set
    End Property

    Protected Sub OnCommand(ByVal e As CommandEventArgs)
        RaiseEvent Command(Me, e)
    End Sub

    ''' <summary>
    ''' Passes any bubbled event on to the parent and returns True, which marks it handled at this
    ''' level.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal args As EventArgs) As Boolean
        RaiseBubbleEvent(source, args)
        Return True
    End Function

    Private Sub IXRORIOImageDropDownList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        ' CommandArgTemplate gets the index as {0} and the value as {1}. The template "row{0}:{1}"
        ' with index 2 and value "x" gives "row2:x". An empty template gives an empty argument.
        Dim EventArg As New CommandEventArgs(CommandName, String.Format(CommandArgTemplate, SelectedIndex, SelectedValue))
        OnCommand(EventArg)
        ' The same arguments are bubbled so a containing control's OnBubbleEvent can treat the
        ' selection change as a command.
        OnBubbleEvent(Me, EventArg)


    End Sub

    Public Property ScrollOffsetName As String
        Get
            Return _ScrollOffsetName
        End Get
        Set(value As String)
            _ScrollOffsetName = value
        End Set
    End Property
End Class
