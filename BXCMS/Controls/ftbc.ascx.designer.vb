Partial Public Class Controls_ftbc

    '''<summary>
    '''ftb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ftb As Global.FreeTextBoxControls.FreeTextBox
End Class
