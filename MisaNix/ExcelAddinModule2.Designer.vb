<System.Runtime.InteropServices.ProgId("MisaNix.ExcelAddinModule2")> _
<System.Runtime.InteropServices.Guid("84792AD9-97AB-46CB-A531-C2FA36FC640D")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Partial Public Class ExcelAddinModule2
    Inherits AddinExpress.MSO.ADXExcelAddinModule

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
    End Sub

    ' This function is called automatically when your add-in is registering. 
    ' Please do NOT add any code here! Use constructor and 'Initialize' event instead
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As Type)
      AddinExpress.MSO.ADXExcelAddinModule.ADXExcelAddinRegister(t)
    End Sub

    ' This function is called automatically when your add-in is unregistering. 
    ' Please do NOT add any code here! Use constructor and 'Finalize' event instead
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
      AddinExpress.MSO.ADXExcelAddinModule.ADXExcelAddinUnregister(t)
    End Sub
 End Class
