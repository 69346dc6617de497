Imports Microsoft.Office.Interop.Excel
Partial Public Class ExcelAddinModule2

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Exposes the host as Excel's interop application object, so callers need not cast
    ''' HostApplication themselves.
    ''' </summary>
    Public ReadOnly Property ExcelApp As Microsoft.Office.Interop.Excel._Application
    Get
      Return CType(Me.HostApplication, Microsoft.Office.Interop.Excel._Application)
    End Get
  End Property

  ''' <summary>
  ''' Returns 0 whatever arguments are given.
  ''' </summary>
  Public Function DRATAREXValues(ByVal LineItemName As String, Optional ByVal Elements As String = "") As Double
    Return 0
  End Function


End Class
