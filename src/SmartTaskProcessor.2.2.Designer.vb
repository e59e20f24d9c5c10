Partial Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

End Class
