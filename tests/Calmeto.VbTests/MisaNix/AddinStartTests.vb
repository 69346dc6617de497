Imports MisaNix
Imports System.IO

''' <summary>
''' The "Addin" collection gives this class the one StartedAddin that the other host test classes
''' also get. xUnit passes it to the constructor.
''' </summary>
<Collection("Addin")>
Public Class AddinStartTests
    Private ReadOnly started As StartedAddin

    Public Sub New(started As StartedAddin)
        Me.started = started
    End Sub

    <Fact>
    Public Sub StartUp_RefusesTheLicence_TagsTelemetry_AndOffersTheComApi()
        ' Start-up completes the licence check without a valid licence. The telemetry log records
        ' the Excel decimal point and the check's result.
        Assert.True(started.Addin.LicenceChecked)
        Assert.False(AddinModule.LicenceValid)
        Dim log = StartedAddin.LogSince(0)
        Assert.Contains("Excel decimal point: ", log)
        Assert.Contains("Licence checked, valid: False", log)
        Assert.IsAssignableFrom(Of ICalmetoApi)(started.Addin.AddinAutomationObject)
        ' The ribbon captions are compared in order, so adding or moving a button changes this
        ' array.
        Assert.Equal(New String() {"Licence", "Check for updates", "Model bot", "Import selected sheets", "Check sheets", "Table link"},
                     started.Addin.RibbonButtons.Select(Function(b) b.Caption).ToArray())
    End Sub

    <Fact>
    Public Sub LicenceDialog_ShowsTheRefusedStatus_AndRefusesAKey()
        Using form As New LicenceKeyForm
            Assert.Equal("Viewer mode", form.statusLabel.Text)
            ' The activate button is expected to stay disabled until the key box has text.
            Assert.False(form.activateBtn.Enabled)
            form.productKeyBox.Text = "ABCD-1234"
            Assert.True(form.activateBtn.Enabled)
        End Using
        Assert.Equal("That is not a valid license key.", LicenceKeyForm.TryActivateLicence("ABCD-1234"))
        ' A malformed key and a blank key are expected to get different messages.
        Assert.Equal("That key does not appear to be valid. Please try again", LicenceKeyForm.TryActivateLicence(" "))
    End Sub

    <Fact>
    Public Sub Udf_DRATAREXValues_ReturnsZero()
        ' In this started state, asking for a named item's value gives 0.
        Assert.Equal(0.0, New ExcelAddinModule2().DRATAREXValues("Revenue"))
    End Sub
End Class
