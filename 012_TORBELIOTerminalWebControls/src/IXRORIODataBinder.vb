' Resolves dotted data-binding expressions such as "Order.Lines[0].Name" against an object by
' walking one segment at a time. Plain segments are read through type descriptors, and bracketed
' segments through arrays, lists or an Item indexer. The public Eval trims and checks the
' expression, hands the walk to the private Eval overload, and turns Boolean results into the
' strings GetString returns for Web_Yes and Web_No. The highlight and title helpers build on Eval,
' and the format overloads map Nothing and DBNull to an empty string.
Imports System.ComponentModel
Imports System.Web.UI

Public NotInheritable Class IXRORIODataBinder


    ''' <summary>
    ''' Can HighLight a Text, add Style to TestSearch
    ''' Use this function to add HighLight css style for search text
    ''' </summary>
    Public Shared Function EvalHighLight(ByVal container As Object, ByVal expression As String, ByVal SearchText As String, ByVal CssClass As String) As Object
        Dim Result As Object
        Result = Eval(container, expression)
        ' Only the first case-insensitive match is wrapped, and only when the result is a string
        ' and both SearchText and CssClass are non-empty; other results pass through unchanged.
        ' Because Eval has already turned Booleans into strings, those can be highlighted too.
        If TypeOf (Result) Is String AndAlso Not String.IsNullOrEmpty(SearchText) AndAlso Not String.IsNullOrEmpty(CssClass) Then
            Dim StringResult As String = CType(Result, String)
            Dim Index As Integer = StringResult.IndexOf(SearchText, 0, StringComparison.InvariantCultureIgnoreCase)
            If Index >= 0 Then
                ' The closing tag goes in first so that Index still points at the start of the
                ' match. For "Hello World" with search "world" and class "hl", Index is 6,
                ' "</span>" goes in at 11, then the opening tag at 6, giving Hello <span
                ' CLASS="hl">World</span>.
                StringResult = StringResult.Insert(Index + SearchText.Length, "</span>")
                StringResult = StringResult.Insert(Index, "<span CLASS=""" + CssClass + """>")
            End If
            Return StringResult
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Processing event for EvalExec
    ''' </summary>
    Public Delegate Function IXRORIODataBinderEvalExecDelegate(ByVal Data As Object, ByVal DataItem As Object) As Object
    ''' <summary>
    ''' A segment containing either opening bracket character is treated as indexed; all other
    ''' segments are plain property names.
    ''' </summary>
    Shared ReadOnly expressionPartSeparator As Char() = {"."c}
    Shared ReadOnly indexExprEndChars As Char() = {"]"c, ")"c}
    Shared ReadOnly indexExprStartChars As Char() = {"["c, "("c}

    Public Shared Function EvalExec(ByVal container As Object, ByVal expression As String, ByVal Handler As IXRORIODataBinderEvalExecDelegate) As Object
        Dim Result As Object = Nothing
        ' This splits and walks the expression directly, skipping the trimming, argument checks
        ' and Yes/No conversion of the public Eval. The handler gets the resolved value as Data
        ' and the original container as DataItem. With no handler, nothing is evaluated and the
        ' result is Nothing.
        If Not Handler Is Nothing Then
            Dim expressionParts As String() = expression.Split(expressionPartSeparator)
            Dim DataItem As Object = Eval(container, expressionParts)
            Result = Handler(Data:=DataItem, DataItem:=container)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Can HighLight a Text, add Style to TestSearch
    ''' Use this function to add HighLight css style for search text
    ''' </summary>
    Public Shared Function EvalHighLightTitle(ByVal container As Object, ByVal expression As String, ByVal SearchText As String, ByVal CssClass As String, ByVal TitleText As String, ByVal TitleKeyFormat As String) As Object
        Dim Result As Object = EvalHighLight(container, expression, SearchText, CssClass)
        ' The title format gets TitleText as {0} and the highlighted value as {1}. With format
        ' "{0}: {1}", title "Name" and value "Bob", the result is "Name: Bob", and any span markup
        ' stays inside {1}.
        If Not Result Is Nothing AndAlso Not String.IsNullOrEmpty(TitleText) AndAlso Not String.IsNullOrEmpty(TitleKeyFormat) Then
            Return String.Format(TitleKeyFormat, TitleText, Result.ToString)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Can Add TitleText from input
    ''' </summary>
    Public Shared Function EvalTitle(ByVal container As Object, ByVal expression As String, ByVal TitleText As String, ByVal TitleKeyFormat As String) As Object
        Dim Result As Object = Eval(container, expression)
        ' Uses the same {0} title and {1} value formatting, without highlighting, and returns a
        ' Nothing result as is.
        If Not Result Is Nothing AndAlso Not String.IsNullOrEmpty(TitleText) AndAlso Not String.IsNullOrEmpty(TitleKeyFormat) Then
            Return String.Format(TitleKeyFormat, TitleText, Result.ToString)
        End If
        Return Result
    End Function
    Public Shared Function Eval(ByVal container As Object, ByVal expression As String) As Object
        If expression Is Nothing Then
            Throw New ArgumentNullException("expression")
        End If

        ' Trimming before the length check makes a whitespace-only expression throw just as
        ' Nothing does, while a null container simply yields Nothing.
        expression = expression.Trim()
        If expression.Length = 0 Then
            Throw New ArgumentNullException("expression")
        End If

        If container Is Nothing Then
            Return Nothing
        End If

        Dim expressionParts As String() = expression.Split(expressionPartSeparator)
        Dim o As Object = Eval(container, expressionParts)
        ' convert boolean value to Yes/No
        If TypeOf (o) Is Boolean Then
            ' A Boolean is replaced by the string GetString returns for Web_Yes or Web_No, so this
            ' overload does not hand back a raw True or False.
            Dim localizedSR As New SR()
            If CBool(o) Then
                o = localizedSR.GetString("Web_Yes")
            Else
                o = localizedSR.GetString("Web_No")
            End If
        End If
        Return o
    End Function

    Private Shared Function Eval(ByVal container As Object, ByVal expressionParts As String()) As Object
        Dim value As Object = container
        Dim i As Integer = 0
        ' Each segment is resolved against the value the previous one produced. Once a segment
        ' yields Nothing, the loop stops and Nothing is returned, so a missing intermediate object
        ' does not throw. For example, "Order.Lines[1]" reads Order, then indexes its Lines
        ' property at position 1.
        While i < expressionParts.Length AndAlso value IsNot Nothing
            Dim exprPart As String = expressionParts(i)
            If exprPart.IndexOfAny(indexExprStartChars) < 0 Then
                value = GetPropertyValue(value, exprPart)
            Else
                value = GetIndexedPropertyValue(value, exprPart)
            End If
            i += 1
        End While
        Return value
    End Function

    Public Shared Function Eval(ByVal container As Object, ByVal expression As String, ByVal format As String) As String
        Dim value As Object = Eval(container, expression)
        ' Nothing and DBNull become String.Empty. Otherwise the value goes through a composite
        ' format such as "{0:N2}", or through ToString when no format is given.
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return String.Empty
        End If
        If String.IsNullOrEmpty(format) Then
            Return value.ToString
        End If
        Return String.Format(format, value)
    End Function

    Public Shared Function GetDataItem(ByVal container As Object) As Object
        Dim foundDataItem As Boolean
        Return GetDataItem(container, foundDataItem)
    End Function

    ''' <summary>
    ''' foundDataItem tells a container with no DataItem at all apart from one whose DataItem is
    ''' Nothing. IDataItemContainer is tried first; otherwise a public instance property named
    ''' DataItem, matched case-insensitively, is read through reflection.
    ''' </summary>
    Public Shared Function GetDataItem(ByVal container As Object, ByRef foundDataItem As Boolean) As Object
        If container Is Nothing Then
            foundDataItem = False
            Return Nothing
        Else
            Dim dataControlItem As IDataItemContainer = TryCast(container, IDataItemContainer)
            If dataControlItem IsNot Nothing Then
                foundDataItem = True
                Return dataControlItem.DataItem
            Else
                Dim dataItemPropInfo As Reflection.PropertyInfo = container.GetType().GetProperty("DataItem", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If dataItemPropInfo Is Nothing Then
                    foundDataItem = False
                    Return Nothing
                End If
                foundDataItem = True
                Return dataItemPropInfo.GetValue(container, Nothing)
            End If
        End If
    End Function

    Public Shared Function GetIndexedPropertyValue(ByVal container As Object, ByVal expr As String) As Object
        If container Is Nothing Then
            Throw New ArgumentNullException("container")
        End If
        If String.IsNullOrEmpty(expr) Then
            Throw New ArgumentNullException("expr")
        End If
        Dim result As Object = Nothing
        Dim isArrayAccess As Boolean = False
        Dim indexStartIndex As Integer = expr.IndexOfAny(indexExprStartChars)
        ' The closing bracket is searched for only after the opening one, and an empty pair such
        ' as "[]" is rejected because its end sits right after its start.
        Dim indexEndIndex As Integer = expr.IndexOfAny(indexExprEndChars, indexStartIndex + 1)
        If indexStartIndex < 0 OrElse indexEndIndex < 0 OrElse indexEndIndex = indexStartIndex + 1 Then
            Throw New ArgumentException("DataBinder_Invalid_Indexed_Expr")
        End If
        Dim prefix As String = Nothing
        Dim index As Object = Nothing
        ' If the literal is quoted, grab what's inside the quotes; otherwise,
        ' extract a number; otherwise just use the literal as is
        Dim key As String = expr.Substring(indexStartIndex + 1, indexEndIndex - indexStartIndex - 1).Trim()
        If indexStartIndex <> 0 Then
            prefix = expr.Substring(0, indexStartIndex)
        End If
        ' The trimmed text between the brackets decides the index. Matching ' or " quotes give the
        ' inner string. A leading digit that parses as an invariant-culture integer gives an
        ' Integer and enables positional access. Anything else is used as a string key, so [5]
        ' gives 5, ['5'] gives "5" and [5a] gives "5a".
        If key.Length <> 0 Then
            If (key.Chars(0) = """"c AndAlso key.Chars(key.Length - 1) = """"c) OrElse (key.Chars(0) = "'"c AndAlso key.Chars(key.Length - 1) = "'"c) Then
                index = key.Substring(1, key.Length - 2)
            ElseIf Char.IsDigit(key.Chars(0)) Then
                Dim val As Integer
                isArrayAccess = Integer.TryParse(key, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, val)
                If isArrayAccess Then
                    index = val
                Else
                    index = key
                End If
            Else
                index = key
            End If
        End If
        ' A key that is empty after trimming, such as "[ ]", leaves index unset and is rejected.
        If index Is Nothing Then
            Throw New ArgumentException("DataBinder_Invalid_Indexed_Expr")
        End If
        Dim indexProp As Object = Nothing
        ' Text before the bracket names a property on the container, so "Items[2]" reads Items
        ' first, while "[2]" indexes the container itself. A prefix property holding Nothing makes
        ' the method return Nothing.
        If prefix IsNot Nothing AndAlso prefix.Length <> 0 Then
            indexProp = GetPropertyValue(container, prefix)
        Else
            indexProp = container
        End If
        If indexProp Is Nothing Then
            Return result
        End If
        Dim indexArray As Array = TryCast(indexProp, Array)
        ' Positional access through Array or IList is used only for integer keys. String keys on
        ' those types fall through to the Item indexer lookup.
        If indexArray IsNot Nothing AndAlso isArrayAccess Then
            Return indexArray.GetValue(CInt(index))
        End If

        If TypeOf indexProp Is IList AndAlso isArrayAccess Then
            Return CType(indexProp, IList)(CInt(index))
        End If

        ' Looks for a public instance Item indexer whose single parameter type equals the index
        ' type, Integer or String, so ["Name"] needs an Item(String) overload.
        Dim indexProperty As Reflection.PropertyInfo = indexProp.GetType().GetProperty("Item", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, Nothing, New Type() {index.GetType()}, Nothing)
        If indexProperty Is Nothing Then
            Throw New ArgumentException("DataBinder_No_Indexed_Accessor", indexProp.GetType().FullName)
        End If
        Return indexProperty.GetValue(indexProp, New Object() {index})
    End Function

    Public Shared Function GetIndexedPropertyValue(ByVal container As Object, ByVal propName As String, ByVal format As String) As String
        Dim value As Object = GetIndexedPropertyValue(container, propName)
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return String.Empty
        End If
        If String.IsNullOrEmpty(format) Then
            Return value.ToString
        End If
        Return String.Format(format, value)
    End Function

    Public Shared Function GetPropertyValue(ByVal container As Object, ByVal propName As String) As Object
        If container Is Nothing Then
            Throw New ArgumentNullException("container")
        End If
        If String.IsNullOrEmpty(propName) Then
            Throw New ArgumentNullException("propName")
        End If
        ' TypeDescriptor lets objects that supply their own property descriptors resolve too, such
        ' as a DataRowView exposing its columns, and the name match ignores case. A missing
        ' property throws rather than returning Nothing.
        Dim descriptor As PropertyDescriptor = TypeDescriptor.GetProperties(container).Find(propName, True)
        If descriptor Is Nothing Then
            Throw New Exception("DataBinder_Prop_Not_Found")
        End If
        Return descriptor.GetValue(container)
    End Function

    Public Shared Function GetPropertyValue(ByVal container As Object, ByVal propName As String, ByVal format As String) As String
        Dim value As Object = GetPropertyValue(container, propName)
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(format) Then
            Return value.ToString()
        Else
            Return String.Format(format, value)
        End If
    End Function

    Friend Shared Function IsNull(ByVal value As Object) As Boolean
        ' Treats both Nothing and DBNull as null for callers inside the assembly.
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
