' Prepares a date-picker web control for rendering in its pre-render handler. It finds or creates
' the text box that holds the chosen date, saves that box's state in view state and adds
' client-side attributes and event handlers to it. It also registers the page-wide JavaScript
' blocks the calendar needs, each under a fixed key so it is written once per page. Finally it
' works out the JavaScript start-date expressions for two pointer dates. The internal text box ID,
' the internal-box flag, the server validator and the pointer fields are instance state that this
' method both reads and rewrites on each pass.
#Region " * Imports * "

Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Resources
Imports System.Text

Imports RangeConverters
#End Region


Namespace TORBELIO.Terminal.WebSite
    Partial Public Class PopCalendar
        Inherits System.Web.UI.WebControls.WebControl
        Implements System.Web.UI.IPostBackEventHandler

#Region " * Methods * "

        ''' <summary>
        ''' Order matters here. The pointer fields are reset first, then the text box is resolved,
        ''' then it gets attributes and scripts, and the pointer expressions are computed last. If
        ''' no text box can be resolved, every later step is skipped.
        ''' </summary>
        Private Sub HandlePreRender(ByVal sender As Object, ByVal e As System.EventArgs)
            '
            '-- En Design mode no hacemos nada
            '
            If (Me.DesignMode) Then
                ' Returning here also skips the pointer-field resets below, so in design mode
                ' those fields keep whatever values they already held.
                Return
            End If

            '
            '-- Declaraciones
            '
            Dim intTextBox As Integer
            ' This one variable first holds the calendar's own text box. Further down it is
            ' reassigned to the controls named by the pointer dates, so it no longer refers to the
            ' calendar box after those lookups.
            Dim objScriptCodeTextBox As TextBox
            ' The first startup block uses this builder as it is. Every later script block starts
            ' from a new builder, so no text leaks from one block into another.
            Dim objScriptCodeBuilder As System.Text.StringBuilder
            Dim strClientID As String
            Dim strScript As String

            '
            '-- Creamos un objeto StringBuilder para realizar todos los Append
            '
            objScriptCodeBuilder = New StringBuilder

            '
            '-- Leemos el ClientId
            '
            strClientID = Me.ClientID

            '
            '-- Inicializamos variables
            '
            InitializeVariables()
            ' All six pointer fields are cleared on each pass. The fallback checks further down
            ' test for an empty string, so a value from an earlier request can never stand in for
            ' a missing one.
            m_strPointerDateBase = ""
            m_intPointerDateIncrement = 0
            m_strPointerDateMessage = ""
            m_strPointerDate2050RelativeSelectDateBase = ""
            m_intPointerDate2050RelativeSelectIncrement = 0
            m_strPointerDate2050RelativeSelectMessage = ""

            '
            '-- Comprobamos si existe el TextBox
            '
            If (m_strInternalTextBoxID = "") Then
                ''
                ''-- Sino existe, lo creamos...
                ''
                m_blnInternalTextBox = True
                ' The ID is derived from the control's own ID; for example, an ID of Cal1 gives
                ' Cal1_Calendar_Internal_TextBox. Once this field is set, later passes take the
                ' Else branch and look the box up instead of building it.
                m_strInternalTextBoxID = Me.ID & "_Calendar_Internal_TextBox"
                ' If a box with this ID already exists among the children, it is reused so that no
                ' duplicate is added.
                objScriptCodeTextBox = CType(FindControl(m_strInternalTextBoxID), TextBox)
                If (objScriptCodeTextBox Is Nothing) Then
                    ''
                    ''-- Limpiamos la colección de controles
                    ''
                    If m_objServerValidate IsNot Nothing Then
                        ' The handler is detached before the validator is dropped, so the
                        ' discarded validator stops calling ServerValidateInternal.
                        RemoveHandler m_objServerValidate.ServerValidate, AddressOf ServerValidateInternal
                    End If
                    ' Clearing the children removes any validator or other child created earlier.
                    ' After this, the new internal box becomes the only child.
                    Me.Controls.Clear()
                    m_objServerValidate = Nothing

                    ''
                    ''-- Creamos el TextBox como no visible
                    ''
                    objScriptCodeTextBox = New TextBox
                    ' View state and server-side AutoPostBack are both off. Postback comes only
                    ' from the onchange attribute added below, and the box's state is kept in this
                    ' control's own view state entries instead.
                    objScriptCodeTextBox.EnableViewState = False
                    objScriptCodeTextBox.AutoPostBack = False
                    objScriptCodeTextBox.ID = m_strInternalTextBoxID
                    ' The hidden box starts out holding the current SelectedDate, so the client
                    ' script has a value to read.
                    objScriptCodeTextBox.Text = SelectedDate
                    objScriptCodeTextBox.Style.Add("position", "absolute")
                    objScriptCodeTextBox.Style.Add("left", "0px")
                    objScriptCodeTextBox.Style.Add("top", "0px")
                    ' The box stays hidden in the browser through CSS. Visible still decides
                    ' whether the server renders it at all.
                    objScriptCodeTextBox.Style.Add("display", "none")
                    objScriptCodeTextBox.Attributes.Add("runat", "server")
                    ' If blnVisible or blnEnabled is False, the checks below also skip registering
                    ' the calendar scripts for this box.
                    objScriptCodeTextBox.Visible = blnVisible
                    objScriptCodeTextBox.Enabled = blnEnabled
                    Me.Controls.Add(objScriptCodeTextBox)
                End If
            Else
                ''
                ''-- Si existe
                ''
                objScriptCodeTextBox = CType(FindControl(m_strInternalTextBoxID), TextBox)
            End If

            ' An external text box ID that does not resolve leaves this variable Nothing. In that
            ' case no attributes, scripts or pointer expressions are produced, and the pointer
            ' fields stay empty from the reset above.
            If Not (objScriptCodeTextBox Is Nothing) Then
                ''
                ''-- Metemos el AutoPostBack
                ''
                If (enumAutoPostBack = AutoPostBackEnum.True) Or (m_blnInternalTextBox And enumAutoPostBack = AutoPostBackEnum.Default) Then

                    ' An AutoPostBack value of True always adds the postback. Default adds it only
                    ' for the internal box; for example, an external box with Default gets no
                    ' onchange postback. The postback targets this control, which implements
                    ' IPostBackEventHandler, and passes the argument "TextBoxChanged".
                    objScriptCodeTextBox.Attributes.Add("onchange", Page.ClientScript.GetPostBackEventReference(Me, "TextBoxChanged"))

                End If

                ''
                ''-- Mostramos / Ocultamos
                ''
                If Not (m_blnInternalTextBox) Then
                    ' For an external box that is shown and enabled, the child controls (the
                    ' validator) are rebuilt if an earlier clear left none.
                    If (objScriptCodeTextBox.Visible) AndAlso (objScriptCodeTextBox.Enabled) Then
                        If (Controls.Count = 0) Then
                            CreateChildControls()
                        End If

                        If Not (m_objServerValidate Is Nothing) Then
                            ' Client-side validation is turned on only when the resolver returns
                            ' 2. The same call further down adds IAM_Control when it does not
                            ' return 2, so at most one of the two applies.
                            m_objServerValidate.EnableClientScript = (ResolveAllowScriptsValidators(ScriptsValidators, GetDefaultScriptsValidators(), 2) = 2)
                        End If
                    Else
                        If Not (m_objServerValidate Is Nothing) Then
                            ' An external box that is hidden or disabled loses its validator
                            ' entirely, with the handler detached first as above.
                            RemoveHandler m_objServerValidate.ServerValidate, AddressOf ServerValidateInternal
                        End If
                        Me.Controls.Clear()
                        m_objServerValidate = Nothing
                    End If
                End If

                ''
                ''-- Guardamos el ClientID
                ''
                m_strInternalTextBoxClientID = objScriptCodeTextBox.ClientID

                ''
                ''-- Sea cual sea el estado de éste TextBox, lo mostramos siempre para saber su estado...
                ''
                objScriptCodeTextBox.EnableViewState = False
                ' These are forced off again here because an external box could have been
                ' configured with them on.
                objScriptCodeTextBox.AutoPostBack = False

                '-- >> Atributos propietarios
                objScriptCodeTextBox.Attributes.Add("JSCalendarTextOwner", Me.ClientID)
                ' These two attributes link the box back to this control's client ID and to its
                ' script identifier. They are removed again below if the box is hidden or
                ' disabled.
                objScriptCodeTextBox.Attributes.Add("JSCalendarTextReady", GetJSID())
                '-- << Atributos propietarios


                If Not (m_blnInternalTextBox) Then
                    ''
                    ''-- Si es el EditBox interno, no asignamos ninguna propiedad
                    ''
                    If Not (m_objServerValidate Is Nothing) Then m_objServerValidate.ErrorMessage = m_strErrorMessage : m_objServerValidate.Text = m_strMarkText

                    ''
                    ''-- Aquí sí que es importante actualizar siempre el estado según el tipo de control.
                    ''-- NOTA: Es necesario venir aquí en cada Load, ya que si no, el estado no será reconocido.
                    ''
                    '0.12A
                    ViewState("2TEXT") = objScriptCodeTextBox.Text
                    ' The flags are stored as the strings "1" and "0" on every request. Anything
                    ' that reads them back must compare them as strings.
                    If (objScriptCodeTextBox.Visible) Then
                        ViewState("2VISIBLE") = "1"
                    Else
                        ViewState("2VISIBLE") = "0"
                    End If
                    If (objScriptCodeTextBox.Enabled) Then
                        ViewState("2ENABLED") = "1"
                    Else
                        ViewState("2ENABLED") = "0"
                    End If
                    If (objScriptCodeTextBox.ReadOnly) Then
                        ViewState("2READONLY") = "1"
                    Else
                        ViewState("2READONLY") = "0"
                    End If

                    ''
                    ''-- Copiamos el Style...
                    ''
                    If CopyStyle() Then
                        ' CopyStyle decides whether the box gets a fixed style from the string
                        ' table or only vertical alignment.
                        objScriptCodeTextBox.Attributes.Add("style", StringTable.GetString(61845))
                    Else
                        objScriptCodeTextBox.Attributes.Add("style", "vertical-align: middle")
                    End If

                    ' Event handler attributes are added only to a box that is both visible and
                    ' enabled.
                    If (objScriptCodeTextBox.Visible) AndAlso (objScriptCodeTextBox.Enabled) Then
                        ''
                        ''-- Definimos el Attributes relativo a la IAM_CONTROL_INVALID...
                        ''
                        objScriptCodeTextBox.Attributes.Add("IAM_Codigo", StringTable.GetString(61884))
                        objScriptCodeTextBox.Attributes.Add("IAM_Variable", StringTable.GetString(61906))
                        ' Same resolver call as above; IAM_Control marks the box whenever
                        ' client-side validation was not turned on.
                        If (ResolveAllowScriptsValidators(ScriptsValidators, GetDefaultScriptsValidators(), 2) <> 2) Then
                            objScriptCodeTextBox.Attributes.Add("IAM_Control", "1")
                        End If

                        '0.53A: Quitamos el Readonly si existe para poderlo seleccionar...
                        If (m_blnReadOnly) Then
                            ' This runs after the 2READONLY snapshot, so that view state entry
                            ' still reflects the server-side ReadOnly property.
                            objScriptCodeTextBox.Attributes.Add("ReadOnly", "false")
                        End If

                        ''
                        ''-- Agregamos el OnFocus
                        ''
                        If (Not (m_strOnFocusOnInternalTextBox.Trim = "")) Then
                            ' A handler that is blank or only whitespace is skipped. Single quotes
                            ' are backslash-escaped so the text can sit inside single-quoted
                            ' JavaScript; for example, alert('x') becomes alert(\'x\').
                            objScriptCodeTextBox.Attributes.Add("onfocus", m_strOnFocusOnInternalTextBox.Replace("'", "\'"))
                        End If

                        ''
                        ''-- Agregamos el OnBlur
                        ''
                        If (Not (m_strOnBlurOnInternalTextBox.Trim = "")) Then
                            objScriptCodeTextBox.Attributes.Add("onblur", m_strOnBlurOnInternalTextBox.Replace("'", "\'"))
                        End If

                        ''
                        ''-- Agregamos el OnKeyUp
                        ''
                        If (Not (m_strOnKeyUpOnInternalTextBox.Trim = "")) Then
                            objScriptCodeTextBox.Attributes.Add("onkeyup", m_strOnKeyUpOnInternalTextBox.Replace("'", "\'"))
                        End If

                        ''
                        ''-- Agregamos el OnClick
                        ''
                        If (Not (m_strOnClickOnInternalTextBox.Trim = "")) Then
                            objScriptCodeTextBox.Attributes.Add("onclick", m_strOnClickOnInternalTextBox.Replace("'", "\'"))
                        End If

                        If (Not (m_strOnKeyDownOnInternalTextBox.Trim = "")) Then
                            ' The key-down handler follows the same rule, with the attribute name
                            ' taken from the string table.
                            objScriptCodeTextBox.Attributes.Add(StringTable.GetString(62197), m_strOnKeyDownOnInternalTextBox.Replace("'", "\'"))
                        End If

                    Else
                        ''
                        ''-- Si no está visible o habilitado, eliminamos los atributos propietarios...
                        ''
                        objScriptCodeTextBox.Attributes.Remove("JSCalendarTextOwner")
                        ' A hidden or disabled external box no longer carries the owner and
                        ' identifier links added above.
                        objScriptCodeTextBox.Attributes.Remove("JSCalendarTextReady")
                    End If

                End If

                ''
                ''-- Hay que controlar el estado de Visible y Enabled...
                ''
                If (objScriptCodeTextBox.Visible) Then
                    ' Script blocks are registered only for a text box that is visible and
                    ' enabled, whether it is the internal box or an external one.
                    If (objScriptCodeTextBox.Enabled) Then

                        '
                        '-- Creamos las dos funciones...
                        '
                        If Not (Page.ClientScript.IsStartupScriptRegistered("_Calendar_Function_Startup")) Then
                            ' A carriage return separates each emitted line of the startup script.
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append("<" & "script language=""JavaScript"">")
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(62336))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(62550) & m_strScriptLanguage & StringTable.GetString(62635))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            ' The minimum year and the minimum date, formatted with
                            ' m_objCultureInfo, are inserted between string-table fragments. The
                            ' maximum bounds are handled the same way below.
                            objScriptCodeBuilder.Append(StringTable.GetString(62744) & m_intMinYear.ToString & StringTable.GetString(62813) & m_intMinYear.ToString & StringTable.GetString(62874) & m_objMinDate.ToString(m_objCultureInfo) & StringTable.GetString(62933))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(62940) & m_intMinYear.ToString & StringTable.GetString(41324) & m_objMinDate.ToString(m_objCultureInfo) & StringTable.GetString(63130))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(63340))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(62550) & m_strScriptLanguage & StringTable.GetString(63618))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(63745) & m_intMaxYear.ToString & StringTable.GetString(63832) & m_intMaxYear.ToString & StringTable.GetString(63911) & m_objMaxDate.ToString(m_objCultureInfo) & StringTable.GetString(62933))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append(StringTable.GetString(63988) & m_intMaxYear.ToString & StringTable.GetString(41324) & m_objMaxDate.ToString(m_objCultureInfo) & StringTable.GetString(64196))
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append("<" & "/script>")
                            ' The key is fixed under GetType(String). So when a page has several
                            ' calendars, the first one to get here supplies the script language
                            ' and the min and max bounds for all of them.
                            Page.ClientScript.RegisterStartupScript(GetType(String), "_Calendar_Function_Startup", objScriptCodeBuilder.ToString)
                        End If
                        ' A client script block is written near the top of the form, whereas the
                        ' startup script above is written near its end.
                        If Not (Page.ClientScript.IsClientScriptBlockRegistered("_Calendar_Function")) Then
                            objScriptCodeBuilder = New StringBuilder
                            objScriptCodeBuilder.Append(StringTable.GetString(64520) & m_strScriptLanguage & StringTable.GetString(64593))
                            objScriptCodeBuilder.Append(StringTable.GetString(64520) & m_strScriptLanguage & StringTable.GetString(64646))
                            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "_Calendar_Function", objScriptCodeBuilder.ToString)
                        End If

                        ''
                        ''-- Registramos los nombres de los días según el formato elegido
                        ''
                        If Not (Page.ClientScript.IsClientScriptBlockRegistered("_Calendar_Constants" & m_objType.Name.Replace(".", "") & "_" & m_enumDayNameFormat.ToString)) Then
                            objScriptCodeBuilder = New StringBuilder
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append("<" & "script language=""JavaScript"">")
                            objScriptCodeBuilder.Append("var " & m_objType.Name.Replace(".", "") & "_DOWs_" & m_enumDayNameFormat.ToString & " = new Array(")
                            ' The loop runs over Ar_strDOWs but reads the names from the parallel
                            ' day-name arrays at the same index. Blank entries are skipped, and a
                            ' comma goes before each kept entry except the one at index 0.
                            For intTextBox = 0 To Ar_strDOWs.Length - 1
                                If (Ar_strDOWs(intTextBox).Trim <> "") Then
                                    If (intTextBox <> 0) Then
                                        objScriptCodeBuilder.Append(",")
                                    End If
                                    If (m_enumDayNameFormat = DayNameFormatEnum.Full) Then
                                        objScriptCodeBuilder.Append("""" & Ar_strDayNames(intTextBox) & """")
                                    ElseIf (m_enumDayNameFormat = DayNameFormatEnum.FirstTwoLetters) Then
                                        ' Substring(0, 2) and Substring(0, 1) need day names at
                                        ' least that long, or they throw.
                                        objScriptCodeBuilder.Append("""" & Ar_strDayNames(intTextBox).Substring(0, 2) & """")
                                    ElseIf (m_enumDayNameFormat = DayNameFormatEnum.FirstLetter) Then
                                        objScriptCodeBuilder.Append("""" & Ar_strDayNames(intTextBox).Substring(0, 1) & """")
                                    Else
                                        ' Any other format value falls back to the abbreviated day
                                        ' names.
                                        objScriptCodeBuilder.Append("""" & Ar_strAbbreviatedDayNames(intTextBox) & """")
                                    End If
                                End If
                            Next
                            objScriptCodeBuilder.Append(");")
                            objScriptCodeBuilder.Append("<" & "/script>")
                            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "_Calendar_Constants" & m_objType.Name.Replace(".", "") & "_" & m_enumDayNameFormat.ToString, objScriptCodeBuilder.ToString)
                        End If
                        ' This block is keyed per type only, not per format. It emits the disabled
                        ' month-day and week-day arrays, using the same blank-skipping and comma
                        ' rules as the day names.
                        If Not (Page.ClientScript.IsClientScriptBlockRegistered("_Calendar_Constants" & m_objType.Name.Replace(".", "") & StringTable.GetString(64860))) Then
                            objScriptCodeBuilder = New StringBuilder
                            objScriptCodeBuilder.Append(System.Convert.ToChar(13))
                            objScriptCodeBuilder.Append("<" & "script language=""JavaScript"">")
                            objScriptCodeBuilder.Append("var " & m_objType.Name.Replace(".", "") & "_Month_Day_Disabled = new Array(")
                            For intTextBox = 0 To Ar_strMonthDayDisabled.Length - 1
                                If (Ar_strMonthDayDisabled(intTextBox).Trim <> "") Then
                                    If (intTextBox <> 0) Then
                                        objScriptCodeBuilder.Append(",")
                                    End If
                                    objScriptCodeBuilder.Append("""" & Ar_strMonthDayDisabled(intTextBox) & """")
                                End If
                            Next
                            objScriptCodeBuilder.Append(");")
                            ' The week-day array's variable name suffix comes from the string
                            ' table and is appended to the type name.
                            objScriptCodeBuilder.Append("var " & m_objType.Name.Replace(".", "") & StringTable.GetString(64920))
                            For intTextBox = 0 To Ar_strWeekDayDisabled.Length - 1
                                If (Ar_strWeekDayDisabled(intTextBox).Trim <> "") Then
                                    If (intTextBox <> 0) Then
                                        objScriptCodeBuilder.Append(",")
                                    End If
                                    objScriptCodeBuilder.Append("""" & Ar_strWeekDayDisabled(intTextBox) & """")
                                End If
                            Next
                            objScriptCodeBuilder.Append(");")
                            objScriptCodeBuilder.Append("<" & "/script>")
                            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "_Calendar_Constants" & m_objType.Name.Replace(".", "") & StringTable.GetString(64860), objScriptCodeBuilder.ToString)
                        End If

                    End If
                End If

                If Not (m_blnInternalTextBox) Then
                    ' For an external box with no associated control ID, the naming container is
                    ' searched only once; the searched flag prevents repeated searches.
                    If (m_strAssociatedControlID.Trim = "") Then
                        If Not (m_blnAssociatedControlSearched) Then
                            FindAssociatedControl(Me.NamingContainer)
                        End If
                    End If

                    ' The script for each individual control is keyed by its client ID, so every
                    ' calendar registers its own block. An empty result registers nothing.
                    strScript = BuildControlScript(True)
                    If (strScript <> "") Then
                        If Not (Page.ClientScript.IsClientScriptBlockRegistered(StringTable.GetString(64947) & strClientID & StringTable.GetString(64960))) Then
                            Page.ClientScript.RegisterClientScriptBlock(GetType(String), StringTable.GetString(64947) & strClientID & StringTable.GetString(64960), System.Convert.ToChar(13) & strScript)
                        End If
                    End If
                End If

                '
                '-- Obtenemos la fecha que será a la que haya que apuntar en el inicio o momento actual, etc.
                '-- ¡Nota!: Sino o hay valor apuntamos a la FECHA o DIA DE HOY.
                '
                If (m_objPointerDateTime.Today) Then
                    ' When Today is set, the pointer uses the browser's current date. Note the
                    ' trailing space in this expression, matching the fallback below.
                    m_strPointerDateBase = "new Date() "
                Else
                    ' An empty date means the start date must come from the control named in the
                    ' pointer, if any. The expression is a string-table prefix joined to that
                    ' control's client ID.
                    If (IsEmptyDate(m_objPointerDateTime.Date)) Then
                        '
                        '-- Buscamos el @Control del PointerDateTime (si es que existe)
                        '       El control debe de ser algún elemento que forme parte del formulario para que el script funcione...
                        '
                        If (m_objPointerDateTime.Control <> "") Then
                            ' CType throws if the found control is not a TextBox. If nothing is
                            ' found, the base stays empty and the fallback below applies.
                            objScriptCodeTextBox = CType(FindControl(m_objPointerDateTime.Control), TextBox)
                            If Not (objScriptCodeTextBox Is Nothing) Then
                                m_strPointerDateBase = StringTable.GetString(65000) & objScriptCodeTextBox.ClientID
                            End If
                        End If
                    Else
                        ' A fixed pointer date is written out as text using a format taken from
                        ' the string table.
                        m_strPointerDateBase = m_objPointerDateTime.Date.ToString(StringTable.GetString(56451))
                    End If
                End If
                '
                '-- Si no se ha definido nada, asignamos "new Date()" al elemento raiz...
                '
                If (m_strPointerDateBase = "") Then m_strPointerDateBase = "new Date() "

                '
                '-- Llenamos el incremento y el mensaje del PointerDateTime
                '
                m_intPointerDateIncrement = m_objPointerDateTime.Increment
                ' The increment and message are copied as they are, whichever branch set the base
                ' expression.
                m_strPointerDateMessage = m_objPointerDateTime.Message

                '
                '-- Obtenemos la fecha que será a la que haya que apuntar en el inicio o momento actual, etc.
                '-- ¡Nota!: Sino o hay valor apuntamos a la FECHA o DIA DE HOY.
                '
                '   ** RANGO DEL 2000-2050
                '
                If (m_objPointerDateTime2050RelativeSelect.Today) Then
                    ' The second pointer repeats the same three-way choice: today, a named
                    ' control, or a fixed date.
                    m_strPointerDate2050RelativeSelectDateBase = "new Date() "
                Else
                    If (IsEmptyDate(m_objPointerDateTime2050RelativeSelect.Date)) Then
                        '
                        '-- Buscamos el @Control del PointerDateTime2050RelativeSelect (si es que existe)
                        '       El control debe de ser algún elemento que forme parte del formulario para que el script funcione...
                        '
                        If (m_objPointerDateTime2050RelativeSelect.Control <> "") Then
                            ' The same CType rule applies here: a control that exists but is not a
                            ' TextBox throws.
                            objScriptCodeTextBox = CType(FindControl(m_objPointerDateTime2050RelativeSelect.Control), TextBox)
                            If Not (objScriptCodeTextBox Is Nothing) Then
                                m_strPointerDate2050RelativeSelectDateBase = StringTable.GetString(65000) & objScriptCodeTextBox.ClientID
                            End If
                        End If
                    Else
                        ' The fixed date for the second pointer uses the same string-table format.
                        m_strPointerDate2050RelativeSelectDateBase = m_objPointerDateTime2050RelativeSelect.Date.ToString(StringTable.GetString(56451))
                    End If
                End If
                '
                '-- Si no se ha definido nada, asignamos "new Date()" al elemento raiz...
                '
                If (m_strPointerDate2050RelativeSelectDateBase = "") Then m_strPointerDate2050RelativeSelectDateBase = "new Date()"

                '
                '-- Llenamos el objeto objPointerDate2050RelativeSelect
                '
                m_intPointerDate2050RelativeSelectIncrement = m_objPointerDateTime2050RelativeSelect.Increment
                ' After this, both pointer bases hold a non-empty JavaScript expression, though
                ' this one's fallback has no trailing space.
                m_strPointerDate2050RelativeSelectMessage = m_objPointerDateTime2050RelativeSelect.Message
            End If

        End Sub

#End Region

    End Class
End Namespace
