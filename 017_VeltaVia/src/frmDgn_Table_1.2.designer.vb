Partial Class frmDgn_Table_1
    Inherits BaseDialogForm

End Class
