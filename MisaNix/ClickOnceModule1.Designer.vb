<System.Runtime.InteropServices.ComVisible(False)> _
 Partial Public Class ClickOnceModule1
    Inherits AddinExpress.MSO.ADXClickOnceModule

    'ADXBeginAddinDefinition (do not modify this code)
    '-----------------------------------------------------------------------
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'this call is required by the designer
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'clean up any resources being used.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ModuleName = "ClickOnceModule1"
    End Sub
    'ADXEndAddinDefinition

End Class
