Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

End Class
