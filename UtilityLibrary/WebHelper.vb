' Shared helpers for ASP.NET Web Forms pages. They turn off response caching, bind and select
' ListBox items, move items between two ListBoxes, build the application's base URL and the user's
' logon name, issue a simple HTTP GET, and attach an onkeypress handler to input controls.
' BindDataList relies on SingleListSetValue and MultipleListSetValue for selection. ToggleListItem
' relies on SortListBox and ClearListBoxSelection. Each method works only on the controls or
' request passed to it, except SetPageCacheToNone, which uses HttpContext.Current.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Net

Public Class WebHelper
    ' ********************************************
    ' *   configure page to disable caching...
    ' *
    Public Shared Sub SetPageCacheToNone()
        ' Expiry is set to one day before now so any cache sees the page as already stale; the
        ' no-cache and no-store calls that follow also stop it being kept at all.
        HttpContext.Current.Response.Cache.SetExpires(DateTime.UtcNow.AddDays(-1))
        HttpContext.Current.Response.Cache.SetValidUntilExpires(False)
        HttpContext.Current.Response.Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)
        HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        HttpContext.Current.Response.Cache.SetNoStore()
    End Sub

    ' ********************************************
    ' *   populate a list from reader object
    ' *   delim_ is delimiter for multiple data values
    ' *
    Public Shared Sub BindDataList(lb As ListBox, Optional value_field As String = Nothing, Optional text_field As String = Nothing,
                    Optional value_ As String = "", Optional default_value As String = "", Optional default_text As String = "", Optional lst As Object = Nothing, Optional delim_ As String = "")
        Dim lit As ListItem
        Dim b_add_default As Boolean = True

        lb.Items.Clear()
        ' A field name is only assigned when one is passed, so names already set on the control
        ' stay in effect otherwise.
        If value_field IsNot Nothing Then
            lb.DataValueField = value_field
        End If
        If text_field IsNot Nothing Then
            lb.DataTextField = text_field
        End If
        lb.DataSource = lst
        lb.DataBind()
        ' insert default value - if defined
        If String.Compare(default_value, "") <> 0 Then
            lit = New ListItem
            lit.Value = default_value
            lit.Text = default_text
            lb.Items.Insert(0, lit)
        End If
        ' select matching value - if defined
        If lb.SelectionMode = ListSelectionMode.Single Then
            If value_ <> "" Then
                SingleListSetValue(lb, value_)
            Else
                If lb.Items.Count > 0 Then
                    lb.SelectedIndex = 0
                End If
            End If
        Else
            ' An empty delim_ makes Split return the whole value_ as one token.
            If value_ <> "" Then
                MultipleListSetValue(lb, value_, delim_)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans items in order and selects the first whose Value matches exactly, using a
    ''' culture-sensitive, case-sensitive compare. If nothing matches, the current selection is left
    ''' as it is.
    ''' </summary>
    Public Shared Sub SingleListSetValue(lb As ListBox, value As String)
        Dim i As Integer = 0

        If lb.Items.Count < 1 Then
            Return
        End If
        For i = 0 To lb.Items.Count - 1
            If String.Compare(lb.Items(i).Value.ToString(), value) = 0 Then
                lb.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects every item whose Value equals any token, without clearing earlier selections. For
    ''' example, value "3,7" with delim "," selects the items valued 3 and 7.
    ''' </summary>
    Public Shared Sub MultipleListSetValue(lb As ListBox, value As String, delim As String)
        Dim st() As String = Split(value, delim)
        Dim i, j As Integer

        i = 0 : j = 0
        For i = 0 To lb.Items.Count - 1
            For j = 0 To st.Length - 1
                If String.Compare(lb.Items(i).Value.ToString(), st(j).ToString()) = 0 Then
                    lb.Items(i).Selected = True
                End If
            Next
        Next
    End Sub

    Public Shared Function AppHomeUrl(pg As System.Web.UI.Page) As String
        Dim rqst As HttpRequest = pg.Request

        If rqst.IsSecureConnection = False Then
            AppHomeUrl = "http://" & rqst.Url.Authority & rqst.ApplicationPath.TrimEnd("/"c) & "/"
        Else
            AppHomeUrl = "https://" & rqst.Url.Authority & rqst.ApplicationPath.TrimEnd("/"c) & "/"
        End If
    End Function

    Public Shared Function AppPhysPath(pg As System.Web.UI.Page) As String
        Return pg.Request.PhysicalApplicationPath
    End Function

    ''' <summary>
    ''' Drops everything up to the first backslash and lowercases the rest, so "DOMAIN\JSmith"
    ''' becomes "jsmith".
    ''' </summary>
    Public Shared Function UserLogon(pg As System.Web.UI.Page) As String
        Dim user_ As String = pg.Request.LogonUserIdentity.Name

        If InStr(user_, "\") > 0 Then
            user_ = Mid(user_, InStr(user_, "\") + 1)
        End If
        Return LCase(user_)
    End Function

    ''' <summary>
    ''' Returns the numeric status code with its description in err_msg, or -1 with the exception
    ''' message. GetResponse throws for error statuses such as 404, so those also return -1.
    ''' </summary>
    Public Shared Function SendHTTPRequest(request_url As String, ByRef err_msg As String) As Integer
        Dim rqst As HttpWebRequest
        Dim resp As HttpWebResponse
        Dim http_result As Integer = 0

        Try
            rqst = HttpWebRequest.Create(request_url)
            resp = rqst.GetResponse
            err_msg = resp.StatusDescription
            http_result = resp.StatusCode
            resp.Close()
        Catch ex As Exception
            err_msg = ex.Message
            http_result = -1
        End Try
        Return http_result
    End Function

    Public Shared Sub ClearListBoxSelection(lt As ListBox)
        For Each item As ListItem In lt.Items
            item.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Selected items are added to ltDest as they are. Unselected ones are copied and ltSrc is
    ''' rebuilt from the copies, which leaves ltSrc with no selection. Moved items arrive still
    ''' selected, so isClearSelection clears every selection in ltDest.
    ''' </summary>
    Public Shared Sub ToggleListItem(ltSrc As ListBox, ltDest As ListBox, Optional isClearSelection As Boolean = True)
        Dim hasMove As Boolean = False
        Dim bucket As New List(Of ListItem)
        Dim tmpItem As ListItem

        For Each item As ListItem In ltSrc.Items
            If item.Selected Then
                ltDest.Items.Add(item)
                hasMove = True
            Else
                tmpItem = New ListItem
                tmpItem.Value = item.Value
                tmpItem.Text = item.Text
                bucket.Add(tmpItem)
            End If
        Next

        ltSrc.Items.Clear()
        For Each item As ListItem In bucket
            tmpItem = New ListItem(item.Text, item.Value)
            ltSrc.Items.Add(tmpItem)
        Next
        If hasMove Then
            SortListBox(ltDest)
        End If
        If isClearSelection Then
            ClearListBoxSelection(ltDest)
        End If
    End Sub

    ''' <summary>
    ''' Items are copied out, sorted, then re-added, because ListItemCollection has no sort of its
    ''' own. List.Sort is not stable, so items with equal Text may swap order.
    ''' </summary>
    Public Shared Sub SortListBox(lbxId As ListBox)
        Dim bucket As New List(Of ListItem)
        Dim cmpr As Comparison(Of ListItem)

        For Each li As ListItem In lbxId.Items
            bucket.Add(li)
        Next
        cmpr = New Comparison(Of ListItem)(AddressOf CompareListItems)
        bucket.Sort(cmpr)
        lbxId.Items.Clear()
        lbxId.Items.AddRange(bucket.ToArray())
    End Sub

    ''' <summary>
    ''' Orders by Text alone with a culture-sensitive compare; Value is ignored.
    ''' </summary>
    Public Shared Function CompareListItems(li1 As ListItem, li2 As ListItem) As Integer
        Return String.Compare(li1.Text, li2.Text)
    End Function

    ' ****************************************************************
    '   proper handle Enter key on forms with multiple submit buttons
    ' ****************************************************************

    Public Shared Sub DisablePressEvent(txt As TextBox)
        ' Returning the result of disableEnterKey lets that page script cancel the keypress in the
        ' browser.
        txt.Attributes.Add("onkeypress", "return disableEnterKey(event)")
    End Sub

    Public Shared Sub DisablePressEvent(txt() As TextBox)
        For Each item As TextBox In txt
            DisablePressEvent(item)
        Next
    End Sub

    Public Shared Sub DisableCheckboxListPressEvent(chkl As CheckBoxList)
        For Each chkItem As ListItem In chkl.Items
            ' The attribute goes on each ListItem so every rendered checkbox gets the handler, not
            ' just the surrounding list.
            chkItem.Attributes.Add("onkeypress", "return disableEnterKey(event)")
        Next
    End Sub

    Public Shared Sub DisableCheckboxListPressEvent(chkl() As CheckBoxList)
        For Each item As CheckBoxList In chkl
            For Each chkItem As ListItem In item.Items
                chkItem.Attributes.Add("onkeypress", "return disableEnterKey(event)")
            Next
        Next
    End Sub

    Public Shared Sub DisableCheckboxPressEvent(chk As CheckBox)
        chk.Attributes.Add("onkeypress", "return disableEnterKey(event)")
    End Sub

    ''' <summary>
    ''' Array overloads apply the same attribute to each control in turn.
    ''' </summary>
    Public Shared Sub DisableCheckboxPressEvent(chk() As CheckBox)
        For Each item As CheckBox In chk
            item.Attributes.Add("onkeypress", "return disableEnterKey(event)")
        Next
    End Sub
End Class
