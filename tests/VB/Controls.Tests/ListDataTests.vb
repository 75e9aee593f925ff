Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TORBELIO.Terminal.WebControls
Imports Xunit

Public Class ListDataTests

    Public Class Person
        Public Property Name As String
    End Class

    ''' <summary>The list as a page holds it: Init builds the layout (pager buttons included).</summary>
    Private Class HostedList
        Inherits IXRORIOListData
        Public ReadOnly Rows As New List(Of String)
        Public Sub New(Optional pageSize As Integer = 0)
            ID = "List"
            Pagging = pageSize > 0
            If Pagging Then Me.PageSize = pageSize
            AddHandler DataBinding, Sub() Rows.Clear()
            AddHandler ItemDataBound, Sub(sender, e) Rows.Add(CType(e.Item.DataItem, Person).Name)
            DataSource = Array.ConvertAll({"Anna", "Bert", "Carl", "Dora", "Emil", "Anton", "Berta", "Zoe", "7up"}, Function(n) New Person With {.Name = n})
            DataTextField = "Name"
            DataSortField = "Name"
            ShowLetterList = True
            Call New Page() With {.EnableEventValidation = False}.Controls.Add(Me)
            OnInit(EventArgs.Empty)
        End Sub
    End Class

    Private Shared Function Shown(list As HostedList) As String
        Return String.Join(",", list.Rows)
    End Function

    Private Shared Function PagerButton(parent As Control, argument As String) As ImageButton
        For Each child As Control In parent.Controls
            Dim button = TryCast(child, ImageButton)
            If button IsNot Nothing AndAlso button.CommandName = "PAGER" AndAlso button.CommandArgument = argument Then Return button
            button = PagerButton(child, argument)
            If button IsNot Nothing Then Return button
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub SortsBothWays()
        Dim list As New HostedList()
        list.DataSortDirection = ComponentModel.ListSortDirection.Ascending
        list.DataBind()
        Assert.Equal("7up,Anna,Anton,Bert,Berta,Carl,Dora,Emil,Zoe", Shown(list))
        list.DataSortDirection = ComponentModel.ListSortDirection.Descending
        list.DataBind()
        Assert.Equal("Zoe,Emil,Dora,Carl,Berta,Bert,Anton,Anna,7up", Shown(list))
    End Sub

    <Fact>
    Public Sub FiltersByLetterAndBySearchText()
        Dim list As New HostedList()
        list.SelectedLetter = "B"
        Assert.Equal("Berta,Bert", Shown(list))
        list.SearchBox = True
        list.DataSearchText = "an"
        list.DataBind()
        Assert.Equal("Anton,Anna", Shown(list))
    End Sub

    <Fact>
    Public Sub LetterNotOnTheBarListsItsItems()
        Dim list As New HostedList()
        list.SelectedLetter = "7"
        Assert.Equal("7up", Shown(list))
        list.DataSource = {New Person With {.Name = "   "}, New Person With {.Name = "Anna"}}
        list.SelectedLetter = "ALL"
        Assert.Contains("   ", list.Rows)
    End Sub

    <Fact>
    Public Sub PagerButtonsTurnThePages()
        Dim list As New HostedList(4)
        list.DataSortDirection = ComponentModel.ListSortDirection.Ascending
        list.DataBind()
        CType(PagerButton(list, "3"), IPostBackEventHandler).RaisePostBackEvent("")
        Assert.Equal("Berta,Carl,Dora,Emil", Shown(list))
        CType(PagerButton(list, "4"), IPostBackEventHandler).RaisePostBackEvent("")
        Assert.Equal(3, list.CurrentPage)
        Assert.Equal("Zoe", Shown(list))
        list.SearchBox = True
        list.DataSearchText = "an"
        list.DataBind()
        Assert.Equal("Anna,Anton", Shown(list))
    End Sub

    <Fact>
    Public Sub SelectsTheClickedRow()
        Dim list As New HostedList()
        list.DataBind()
        list.RaisePostBackEvent("Select=1")
        Assert.Equal("Emil", CType(list.SelectItem, Person).Name)
        ' An item selected by identity on the third page stays selected when the list is bound again.
        Dim paged As New HostedList(4) With {.DataIdentyField = "Name"}
        paged.DataSortDirection = ComponentModel.ListSortDirection.Ascending
        paged.DataBind()
        paged.SelectByIdenty(New Person With {.Name = "Zoe"})
        Assert.Equal(3, paged.CurrentPage)
        Assert.Equal("Zoe", CType(paged.SelectItem, Person).Name)
        paged.DataBind()
        Assert.Equal("Zoe", CType(paged.SelectItem, Person).Name)
        ' A row without an identity is passed over.
        paged.DataSource = {New Person, New Person With {.Name = "Zoe"}}
        paged.SelectByIdenty(New Person With {.Name = "Zoe"})
        Assert.Equal("Zoe", CType(paged.SelectItem, Person).Name)
    End Sub
End Class
