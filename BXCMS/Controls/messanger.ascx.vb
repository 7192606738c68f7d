Imports System.Web.Profile

Public Class Controls_Messanger
    Inherits System.Web.UI.UserControl

    ''' <summary>Hidden Field with a result of message processing</summary>
    Protected WithEvents hProcessMessageResult As System.Web.UI.WebControls.HiddenField
    
    ''' <summary>Literal with success part of message</summary>
    Protected WithEvents ltSuccess As System.Web.UI.WebControls.Literal
    
    ''' <summary>Literal with error part of message</summary>
    Protected WithEvents ltError As System.Web.UI.WebControls.Literal

    ''' <summary>Control - Messanger's Div</summary>
    Protected WithEvents dvMessangerGlobal As System.Web.UI.HtmlControls.HtmlGenericControl


    ''' <summary>
    ''' CSS Style for hidden message area
    ''' </summary>
    Private Const _div_style_none As String = "border: 1px solid maroon; display: none; padding: 2px; width:1004px;"

    ''' <summary>
    ''' CSS Style for Error message
    ''' </summary>
    Private Const _div_style_block_error As String = "border: 1px solid maroon; display: block; padding:2px;  width:1004px; background-color:#FFFFB9; "

    ''' <summary>
    ''' CSS Style for Success message
    ''' </summary>
    Private Const _div_style_block_success As String = "border: 1px solid maroon; display: block; padding:2px;  width:1002px;"


    ''' <summary>
    ''' User's Profile
    ''' </summary>
    ''' <value>Profile</value>
    ''' <returns>Profile Object</returns>
    Protected ReadOnly Property Profile() As DefaultProfile
        Get
            ' CType throws if the profile is of another type.
            Return CType(Me.Context.Profile, DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Global.asax's Application Instance
    ''' </summary>
    ''' <value>Global.asax's Application Instance</value>
    ''' <returns>Global.asax's Application Instance</returns>
    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Page Load event
    ''' </summary>
    ''' <param name="sender">Source control</param>
    ''' <param name="e">Event</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If (Not Me.Page.IsPostBack) Then
            dvMessangerGlobal.Attributes.Add("style", _div_style_none)
        End If

        'if there is no message - clean Message area   
        If (Me.hProcessMessageResult.Value = "") Then
            ' On a postback the hidden field returns the last message shown. Only when it is empty
            ' is the banner reset; otherwise text and style stay as the previous request left
            ' them.
            CleanUpMessages()
        End If


    End Sub

    ''' <summary>
    ''' Display Error Message
    ''' </summary>
    ''' <param name="msg">message to display</param>
    Public Sub DisplayError(ByVal msg As String)
        ' Clears both parts first so success and error text never show together.
        CleanUpMessages()

        ltError.Text = "Error: " & msg
        dvMessangerGlobal.Attributes.Add("style", _div_style_block_error)

        ' A non-empty value keeps this message across the next postback. An empty msg is shown now
        ' but cleared by the next Page_Load.
        hProcessMessageResult.Value = msg

    End Sub

    ''' <summary>
    ''' Display Success Message
    ''' </summary>
    ''' <param name="msg">message to display</param>
    Public Sub DisplaySuccess(ByVal msg As String)

        CleanUpMessages()

        ltSuccess.Text = "Success! " & msg
        dvMessangerGlobal.Attributes.Add("style", _div_style_block_success)

        ' Same rule as DisplayError: an empty msg does not survive a postback.
        hProcessMessageResult.Value = msg


    End Sub

    ''' <summary>
    ''' Hide Div and Clean Up Message
    ''' </summary>
    Public Sub CleanUpMessages()

        ltSuccess.Text = ""
        ltError.Text = ""

        ' Each call writes the whole style string, so the last call in a request decides whether
        ' the banner shows.
        dvMessangerGlobal.Attributes.Add("style", _div_style_none)

        hProcessMessageResult.Value = ""

    End Sub

End Class
