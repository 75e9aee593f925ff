' Renders the PopCalendar control's HTML output from a target TextBox found by m_ControlID. Render
' works in two stages that share the fields set elsewhere in the class. In the first stage it can
' write the text box and button markup. In the second it renders the child controls and then
' writes one block of settings, each line prefixed with ClientID. Every literal fragment comes
' from StringTable.GetString, and the control's field values are spliced between fragments. The
' second stage clears m_PostBackValue and can negate m_OffsetX, so a render changes those fields.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RangeConverters

Namespace TORBELIO.Terminal.WebSite

    Partial Public Class PopCalendar
        Inherits WebControl


#Region "Render"
        ''' <summary>
        ''' Execute all ClientScript for the Popcalendar and render HTML
        ''' </summary>
        ''' <param name="writer">System.Web.UI.HtmlTextWriter</param>
        ''' <remarks></remarks>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' At design time only the output of GetDesignTimeHtml is written, and none of the
            ' runtime fields or child controls are touched.
            If Me.DesignMode Then
                writer.Write(Me.GetDesignTimeHtml())
                Exit Sub
            End If

            'Get control selected
            Dim objText As TextBox = CType(Me.FindControl(Me.m_ControlID), TextBox)

            'If the TextBox(Control Selected) do not exist, then there is an error and we exit Render.
            If objText Is Nothing Then Exit Sub


            'Textbox
            Dim sbTextBox As StringBuilder = New StringBuilder
            ' The visibility and enabled state of the target TextBox are read once here and decide
            ' which of the two output stages run.
            Dim Client_id As String = Me.ClientID
            Dim Textbox_visible As Boolean = objText.Visible
            Dim Textbox_enabled As Boolean = objText.Enabled
            ' This counter is shared by the child-control loop and the two day-list loops further
            ' down.
            Dim i As Integer = 0
            ' The text box markup is written only when m_RenderTextBox is set and the target
            ' TextBox is visible. The settings block below does not depend on m_RenderTextBox.
            If Me.m_RenderTextBox AndAlso Textbox_visible Then
                sbTextBox = New StringBuilder
                sbTextBox.Append(StringTable.GetString(65047) & Client_id & StringTable.GetString(65068))

                ' Both this control and the target TextBox must be enabled to get the value and
                ' name fragments. Otherwise a single fixed fragment stands in for them.
                If Me.m_IsEnabled AndAlso Textbox_enabled Then
                    If Me.m_Text.Trim <> "" Then
                        ' The trimmed text goes through three replacements: two fragments are both
                        ' replaced by GetReplacementText(), and a third is swapped for another
                        ' fixed fragment. Text that is empty or only whitespace is skipped.
                        sbTextBox.Append(StringTable.GetString(65089) & Me.m_Text.Trim.Replace(StringTable.GetString(65104), Me.GetReplacementText()).Replace(StringTable.GetString(35015), Me.GetReplacementText()).Replace(StringTable.GetString(44348), StringTable.GetString(62095)) & StringTable.GetString(65121))
                    End If
                    ' m_TextBoxName is inserted as is. It is neither trimmed nor passed through
                    ' any replacement.
                    sbTextBox.Append(StringTable.GetString(65126) & Me.m_TextBoxName & StringTable.GetString(65189))
                    sbTextBox.Append(StringTable.GetString(65208))
                Else
                    sbTextBox.Append(StringTable.GetString(65253))
                End If

                ' This condition is the negation of the enclosing If on m_RenderTextBox and
                ' Textbox_visible.
                If Not Me.m_RenderTextBox OrElse Not Textbox_visible Then
                    sbTextBox.Append(StringTable.GetString(65298))
                End If

                ' The style value is lowercased before it is compared, so the match ignores the
                ' case of the stored value. Each of the two further style items falls back to a
                ' fixed fragment when it is absent.
                If Not Me.Style.Item(StringTable.GetString(60472)) Is Nothing AndAlso Me.Style.Item(StringTable.GetString(60472)).ToLower = StringTable.GetString(60489) Then
                    sbTextBox.Append(StringTable.GetString(60678))
                    If Not Me.Style.Item(StringTable.GetString(60715)) Is Nothing Then
                        sbTextBox.Append(StringTable.GetString(60722) & Me.Style.Item(StringTable.GetString(60715)).ToString & StringTable.GetString(43490))
                    Else
                        sbTextBox.Append(StringTable.GetString(60731))
                    End If
                    If Not Me.Style.Item(StringTable.GetString(60506)) Is Nothing Then
                        sbTextBox.Append(StringTable.GetString(60748) & Me.Style.Item(StringTable.GetString(60506)).ToString & StringTable.GetString(43490))
                    Else
                        sbTextBox.Append(StringTable.GetString(60759))
                    End If
                    sbTextBox.Append(StringTable.GetString(61021))
                End If

                ' The button fragment always carries ClientID and m_ButtonImage. The extra
                ' fragment that follows is added only when this control or the target TextBox is
                ' disabled.
                sbTextBox.Append(StringTable.GetString(65335) & Me.ClientID & StringTable.GetString(65402) & Me.m_ButtonImage & StringTable.GetString(42362))
                If Not Me.m_IsEnabled OrElse Not Textbox_enabled Then
                    sbTextBox.Append(StringTable.GetString(65525))
                End If

                sbTextBox.Append(StringTable.GetString(65540))
                ' This repeats the replacement chain from the enabled branch, but it is applied
                ' regardless of the enabled state.
                If Me.m_Text.Trim <> "" Then
                    sbTextBox.Append(StringTable.GetString(65627) & Me.m_Text.Trim.Replace(StringTable.GetString(65104), Me.GetReplacementText()).Replace(StringTable.GetString(35015), Me.GetReplacementText()).Replace(StringTable.GetString(44348), StringTable.GetString(62095)) & StringTable.GetString(65121))
                End If
                sbTextBox.Append(StringTable.GetString(65638))

                'Write Textbox
                writer.Write(sbTextBox.ToString)
            End If


            'Popcalendar
            If Textbox_visible AndAlso Textbox_enabled Then
                ' Child controls are rendered from the last index down to the first, before the
                ' settings block, and only when the target TextBox is both visible and enabled.
                If Me.HasControls Then
                    For i = Me.Controls.Count - 1 To 0 Step -1
                        Me.Controls(i).RenderControl(writer)
                    Next
                End If

                ' A fresh builder is used so that nothing from the text box stage is written
                ' twice.
                sbTextBox = New StringBuilder
                ' The m_ScriptMarker fragment pair opens the block here and is appended again at
                ' the end, so the settings sit between two identical markers.
                sbTextBox.Append(StringTable.GetString(65657) & Me.m_ScriptMarker & StringTable.GetString(65748))
                sbTextBox.Append(StringTable.GetString(64753))
                sbTextBox.Append(StringTable.GetString(43441) & Client_id & StringTable.GetString(65757) & Client_id & StringTable.GetString(47885))
                sbTextBox.Append(Client_id & StringTable.GetString(65810) & Me.m_DateFormat & StringTable.GetString(65829))
                sbTextBox.Append(Client_id & StringTable.GetString(65834) & Me.m_DateSeparator & StringTable.GetString(65857))

                If Me.m_ControlCssClass.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(65872) & Me.m_ControlCssClass.Trim & StringTable.GetString(65829))
                End If

                ' Auto emits m_FirstDayOfWeek through its ToString. Any other StartAt value emits
                ' the enum's integer value, so StartAt and m_FirstDayOfWeek feed the same setting.
                If Me.StartAt = StartAtEnum.Auto Then
                    sbTextBox.Append(Client_id & StringTable.GetString(65929) & Me.m_FirstDayOfWeek.ToString & StringTable.GetString(43490))
                Else
                    sbTextBox.Append(Client_id & StringTable.GetString(65929) & CInt(Me.StartAt).ToString & StringTable.GetString(43490))
                End If

                If Me.GetTheme() <> StringTable.GetString(65948) Then
                    sbTextBox.Append(Client_id & StringTable.GetString(65953) & Me.GetTheme() & StringTable.GetString(65829))
                End If

                ' The position setting is emitted only when IndexOfOption returns something other
                ' than 0, the value also passed as its third argument. IndexOfOption is called
                ' twice with identical arguments.
                If Me.IndexOfOption(Me.m_Position, Me.GetPositions(), 0) <> 0 Then
                    sbTextBox.Append(Client_id & StringTable.GetString(65974) & Me.IndexOfOption(Me.m_Position, Me.GetPositions(), 0).ToString & StringTable.GetString(43490))
                End If

                ' Only the fact that the index differs from 2 is emitted; the index value itself
                ' is not written.
                If Me.IndexOfOption(Me.ScriptsValidators, Me.GetScriptsValidatorsList(), 2) <> 2 Then
                    sbTextBox.Append(Client_id & StringTable.GetString(65993))
                End If

                If Me.ShowWeekNumber Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66032))
                End If

                If Not Me.ShowToday Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66069))
                Else
                    ' Today's date is formatted with m_Culture and substituted into m_TodayText.
                    ' The second Replace pair (35326 to 66128) is applied to every free-text value
                    ' in this block, including names, descriptions and validator messages.
                    sbTextBox.Append(Client_id & StringTable.GetString(66096) & Me.m_TodayText.Replace(StringTable.GetString(58680), Date.Today.ToString(StringTable.GetString(66125), Me.m_Culture)).Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(65829))
                End If

                ' m_NullDateText is checked in trimmed form but emitted untrimmed, with only the
                ' shared replacement applied.
                If Me.m_NullDateText.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66133) & Me.m_NullDateText.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(65829))
                End If

                ' Only non-default states produce a line. ShowWeekend adds one when true, while
                ' the holiday, special-day and selection flags add one when false.
                If Me.ShowWeekend Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66174))
                End If
                If Not Me.ShowHolidays Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66205))
                End If
                If Not Me.ShowSpecialDay Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66238))
                End If
                If Not Me.SelectWeekend Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66275))
                End If
                If Not Me.SelectHoliday Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66310))
                End If

                ' Each range bound, whether a literal date or a control ID, is emitted trimmed and
                ' only when it is not blank.
                If Me.m_From.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66345) & Me.m_From.Trim & StringTable.GetString(65829))
                End If
                If Me.m_To.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66410) & Me.m_To.Trim & StringTable.GetString(65829))
                End If
                If Me.m_FromControl.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66473) & Me.m_FromControl.Trim & StringTable.GetString(65829))
                End If
                If Me.m_ToControl.Trim <> "" Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66536) & Me.m_ToControl.Trim & StringTable.GetString(65829))
                End If

                ' A holiday setting is emitted only when it differs from the fixed fragment. Its
                ' index in GetShowOptions is written with 0 as the fallback argument, and the
                ' holiday name follows only when it is not blank. The name check trims but the
                ' emitted name is untrimmed.
                If Me.ShowCarnival.Trim <> StringTable.GetString(38119) Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66599) & Me.IndexOfOption(Me.ShowCarnival.Trim, Me.GetShowOptions(), 0).ToString & StringTable.GetString(43490))
                    If Me.m_CarnivalName.Trim <> "" Then
                        sbTextBox.Append(Client_id & StringTable.GetString(66626) & Me.m_CarnivalName.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(65829))
                    End If
                End If

                ' This follows the same rule as the carnival setting above, applied to the
                ' GoodFriday fields.
                If Me.ShowGoodFriday.Trim <> StringTable.GetString(38119) Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66661) & Me.IndexOfOption(Me.ShowGoodFriday.Trim, Me.GetShowOptions(), 0).ToString & StringTable.GetString(43490))
                    If Me.m_GoodFridayName.Trim <> "" Then
                        sbTextBox.Append(Client_id & StringTable.GetString(66692) & Me.m_GoodFridayName.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(65829))
                    End If
                End If

                If Me.Fade <> 0 Then
                    ' Fade is formatted through m_NumberFormat instead of the default ToString.
                    sbTextBox.Append(Client_id & StringTable.GetString(66731) & Me.Fade.ToString(Me.m_NumberFormat) & StringTable.GetString(43490))
                End If
                If Me.Shadow Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66744))
                End If
                If Me.Move Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66765))
                End If
                If Not Me.KeepInside Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66782))
                End If
                If Me.m_AutoPostBack Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66811))
                End If

                ' The z-index line is written on every render, even when the value is 0.
                sbTextBox.Append(Client_id & StringTable.GetString(66852) & Me.m_ZIndex.ToString & StringTable.GetString(43490))

                If Me.WeekNumberFormula = WeekNumberFormulaEnum.ISO8601 Then
                    sbTextBox.Append(Client_id & StringTable.GetString(66881))
                End If

                If Me.m_ShowClearButton Then
                    ' A blank ClearButtonText falls back to a fixed fragment; otherwise the
                    ' trimmed text is emitted.
                    If Me.m_ClearButtonText.Trim = "" Then
                        sbTextBox.Append(Client_id & StringTable.GetString(66924))
                    Else
                        sbTextBox.Append(Client_id & StringTable.GetString(66993) & Me.m_ClearButtonText.Trim & StringTable.GetString(65829))
                    End If
                End If

                ' In right-to-left layout the field itself is negated, so m_OffsetX keeps the
                ' flipped sign after this call. For example, an offset of 10 is emitted as -10 and
                ' stays -10 in the field.
                If Me.IsRightToLeft() Then
                    Me.m_OffsetX = -1 * Me.m_OffsetX
                    sbTextBox.Append(Client_id & StringTable.GetString(67028))
                End If
                ' Zero offsets produce no line. The right-to-left check runs first, so the emitted
                ' sign already reflects the flip.
                If Me.m_OffsetX <> 0 Then
                    sbTextBox.Append(Client_id & StringTable.GetString(67041) & Me.m_OffsetX.ToString & StringTable.GetString(43490))
                End If
                If Me.m_OffsetY <> 0 Then
                    sbTextBox.Append(Client_id & StringTable.GetString(67054) & Me.m_OffsetY.ToString & StringTable.GetString(43490))
                End If

                ' This date uses the one-argument ToString, so the thread's current culture
                ' applies here rather than m_Culture.
                sbTextBox.Append(Client_id & StringTable.GetString(67067) & Date.Today.ToString(StringTable.GetString(56451)) & StringTable.GetString(67096))
                ' All three culture lines use m_Culture.Name with the same fragment removed. Only
                ' the first of them also carries m_LanguageIndex.
                sbTextBox.Append(Client_id & StringTable.GetString(67129) & Me.m_Culture.Name.Replace(StringTable.GetString(54504), "") & StringTable.GetString(64839) & Me.m_LanguageIndex.ToString & StringTable.GetString(43490))
                sbTextBox.Append(Client_id & StringTable.GetString(67162) & Me.m_Culture.Name.Replace(StringTable.GetString(54504), "") & StringTable.GetString(67199))
                sbTextBox.Append(Client_id & StringTable.GetString(67224) & Me.m_Culture.Name.Replace(StringTable.GetString(54504), "") & StringTable.GetString(67271))
                sbTextBox.Append(Client_id & StringTable.GetString(67298))

                ' Special days accept two shapes. SpecialDaysObject1 writes Day, Month and Year,
                ' and SpecialDaysObject2 writes Sequence, DayWeek and Month as integers. In both,
                ' the numbers are joined by the same separator fragment and followed by the
                ' escaped description. Items of any other type are skipped silently.
                For i = 0 To Me.m_SpecialDaysSorted.Count - 1
                    If TypeOf Me.m_SpecialDaysSorted(i) Is SpecialDaysObject1 Then
                        Dim obj As SpecialDaysObject1 = CType(Me.m_SpecialDaysSorted(i), SpecialDaysObject1)
                        sbTextBox.Append(Client_id & StringTable.GetString(67331) & obj.Day.ToString & StringTable.GetString(38692) & obj.Month.ToString & StringTable.GetString(38692) & obj.Year.ToString & StringTable.GetString(67356) & obj.Description.ToString.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                    ElseIf TypeOf Me.m_SpecialDaysSorted(i) Is SpecialDaysObject2 Then
                        Dim obj2 As SpecialDaysObject2 = CType(Me.m_SpecialDaysSorted(i), SpecialDaysObject2)
                        sbTextBox.Append(Client_id & StringTable.GetString(67361) & CInt(obj2.Sequence).ToString & StringTable.GetString(38692) & CInt(obj2.DayWeek).ToString & StringTable.GetString(38692) & CInt(obj2.Month).ToString & StringTable.GetString(67356) & obj2.Description.ToString.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                    End If
                Next

                ' Marked days also accept SpecialDaysObject3. It writes the three BeginDate parts
                ' followed by Interval, Frequency as an integer, and Times. For example, Interval
                ' 2 and Times 4 appear as 2 and 4 between the separator fragments.
                For i = 0 To Me.m_MarkedDaysSorted.Count - 1
                    If TypeOf Me.m_MarkedDaysSorted(i) Is SpecialDaysObject1 Then
                        Dim objR As SpecialDaysObject1 = CType(Me.m_MarkedDaysSorted(i), SpecialDaysObject1)
                        sbTextBox.Append(Client_id & StringTable.GetString(67404) & objR.Day.ToString & StringTable.GetString(38692) & objR.Month.ToString & StringTable.GetString(38692) & objR.Year.ToString & StringTable.GetString(67356) & objR.Description.ToString.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                    ElseIf TypeOf Me.m_MarkedDaysSorted(i) Is SpecialDaysObject2 Then
                        Dim objR2 As SpecialDaysObject2 = CType(Me.m_MarkedDaysSorted(i), SpecialDaysObject2)
                        sbTextBox.Append(Client_id & StringTable.GetString(67435) & CInt(objR2.Sequence).ToString & StringTable.GetString(38692) & CInt(objR2.DayWeek).ToString & StringTable.GetString(38692) & CInt(objR2.Month).ToString & StringTable.GetString(67356) & objR2.Description.ToString.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                    ElseIf TypeOf Me.m_MarkedDaysSorted(i) Is SpecialDaysObject3 Then
                        Dim objR3 As SpecialDaysObject3 = CType(Me.m_MarkedDaysSorted(i), SpecialDaysObject3)
                        sbTextBox.Append(Client_id & StringTable.GetString(67484) & objR3.BeginDate.Day.ToString & StringTable.GetString(38692) & objR3.BeginDate.Month.ToString & StringTable.GetString(38692) & objR3.BeginDate.Year.ToString & StringTable.GetString(38692) & objR3.Interval.ToString & StringTable.GetString(38692) & CInt(objR3.Frequency).ToString & StringTable.GetString(38692) & objR3.Times.ToString & StringTable.GetString(67356) & objR3.Description.ToString.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                    End If
                Next

                ' The postback line is written only when a value is pending. The value is then
                ' cleared, so a later render does not emit the line again until m_PostBackValue is
                ' set once more.
                If Me.m_PostBackValue <> "" Then
                    sbTextBox.Append(StringTable.GetString(67535) & Me.m_TextBoxName & StringTable.GetString(47885))
                End If
                Me.m_PostBackValue = ""

                ' Both the From and To validator entries are always written, whether or not their
                ' IDs are set, and each message gets the shared replacement.
                sbTextBox.Append(StringTable.GetString(67606) & Me.m_TextBoxName & StringTable.GetString(67659) & Me.m_FromValidatorID & StringTable.GetString(43780) & Me.m_FromValidatorType.ToString & StringTable.GetString(67356) & Me.m_FromValidatorMessage.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(67659) & Me.m_ToValidatorID & StringTable.GetString(43780) & Me.m_ToValidatorType.ToString & StringTable.GetString(67356) & Me.m_ToValidatorMessage.Replace(StringTable.GetString(35326), StringTable.GetString(66128)) & StringTable.GetString(47885))
                sbTextBox.Append(StringTable.GetString(49773))
                sbTextBox.Append(StringTable.GetString(65657) & Me.m_ScriptMarker & StringTable.GetString(65748))

                ' The whole block is written in a single call, after the text box markup and the
                ' child controls.
                writer.Write(sbTextBox.ToString)
            End If

        End Sub 'Render

#End Region

    End Class
End Namespace
