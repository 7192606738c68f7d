Partial Public Class Login

    Protected WithEvents ltError As Global.System.Web.UI.WebControls.Literal

    Protected WithEvents account_username As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents account_pwd As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents btLogin As Global.System.Web.UI.WebControls.Button

    Protected WithEvents pnLogin As Global.System.Web.UI.UpdatePanel
End Class
