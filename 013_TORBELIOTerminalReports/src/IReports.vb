' Declares members a report implements: a start and end date, a string selection, and a
' Boolean-returning data load.
Imports System.Windows.Forms
Imports DevExpress.XtraReports.UI

Public Interface IReports

    Property DateRangeStart() As System.DateTime
    Property DateRangeEnd() As System.DateTime
    Property DropRangeSelect() As String
    Function LoadData() As Boolean


End Interface
