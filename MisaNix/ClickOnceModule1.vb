Partial Public Class ClickOnceModule1
    Inherits AddinExpress.MSO.ADXClickOnceModule
    

End Class
