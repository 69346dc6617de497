<System.Runtime.InteropServices.ComVisible(True)> _
Partial Public Class ClickTwiceModule1
    Inherits AddinExpress.Deployment.ADXClickTwiceModule

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        '
        'ClickTwiceModule1
        '
        Me.ModuleName = "ClickTwiceModule1"

    End Sub

    Public Sub New(ByVal parentWindowHandle As IntPtr)
        MyBase.New(parentWindowHandle)
        InitializeComponent()
    End Sub

End Class
