' Shows, on request, the logged actions for one item named by ItemID and ObjectName, both kept in
' ViewState so they survive postbacks. The show link fetches rows from the data layer and raises
' LogError with ControlError when it gets Nothing back. The repeater formats each row, and
' HideResults swaps the history panel and the show link.
Partial Public Class Controls_ActionHistory
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Read from app settings and used as the date part of each row's timestamp.
    ''' </summary>
    Private _date_format As String = System.Configuration.ConfigurationManager.AppSettings("DateFormat")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            HideResults(False)
        End If
    End Sub

#Region "Events"
    Public Event LogError(ByVal msg As String)
#End Region

#Region "Properties"
    Public Property ControlError() As String
        Get
            Return CType(ViewState("ControlError"), String)
        End Get
        Set(ByVal value As String)
            ViewState("ControlError") = value
        End Set
    End Property

    Public Property ItemID() As Integer?
        Get
            Return ViewState("ItemID")
        End Get
        Set(ByVal value As Integer?)
            ViewState("ItemID") = value
        End Set
    End Property

    Public Property ObjectName() As String
        Get
            Return ViewState("ObjectName")
        End Get
        Set(ByVal value As String)
            ViewState("ObjectName") = value
        End Set
    End Property
#End Region

    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        HideResults(False)
    End Sub

    Protected Sub lnkShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkShow.Click
        ltHeader.Text = ""
        ' Without both an item id and an object name there is nothing to query, so the panel stays
        ' hidden.
        If Not ItemID.HasValue Or ObjectName Is Nothing Then Exit Sub
        HideResults(True)
        ' Starts in the empty state; only a non-empty result reverses these two settings.
        ltNoRecords.Visible = True
        rpt.Visible = False
        ' When this returns Nothing, ControlError's value is the message passed to LogError.
        Dim selItems = BXMCSDBLayer.PI.GetActionHistory(ItemID, ObjectName, ControlError)
        If selItems Is Nothing Then
            RaiseEvent LogError(ControlError)
            Exit Sub
        End If
        ' ContentText is labelled Content Item and ContentBox Container; other names show as is,
        ' e.g. Page with ItemID 7 gives "Action history for Page ID=7".
        ltHeader.Text = "Action history for " + IIf(ObjectName = "ContentText" Or ObjectName = "ContentBox", IIf(ObjectName = "ContentText", "Content Item", "Container"), ObjectName) + " ID=" + ItemID.ToString
        ' An empty list leaves the no-records message under the header.
        If selItems.Count = 0 Then Exit Sub
        rpt.Visible = True
        ltNoRecords.Visible = False
        rpt.DataSource = selItems
        rpt.DataBind()
    End Sub

    Protected Sub rpt_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt.ItemDataBound
        Try
            ' Header and footer rows are skipped; Item rows get grey and AlternatingItem rows
            ' white.
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Or e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Then
                Dim row As System.Web.UI.HtmlControls.HtmlTableRow = e.Item.FindControl("rowItem")
                If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then
                    row.Attributes.Add("style", "background-color: #EEEEEE;")
                Else
                    row.Attributes.Add("style", "background-color: white;")
                End If
                Dim item As BXMCSDBLayer.sp_actionhistory_selectResult = e.Item.DataItem
                Dim lit As System.Web.UI.WebControls.Literal = e.Item.FindControl("modDT")
                lit.Text = Format(item.modDT, _date_format) & " " & FormatDateTime(item.modDT, DateFormat.LongTime)
                lit = e.Item.FindControl("modUser")
                lit.Text = item.modUser
                lit = e.Item.FindControl("action_desc")
                lit.Text = item.action_desc
            End If
        Catch ex As Exception
            ' A failing row is reported to the host instead of stopping the bind.
            RaiseEvent LogError(ex.Message & "<br />" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' True shows the panel and hides the show link; False does the reverse.
    ''' </summary>
    Private Sub HideResults(ByVal b As Boolean)
        dvHistory.Visible = b
        lnkShow.Visible = Not b
    End Sub

End Class
