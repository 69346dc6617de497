' Collects facts about the machine and the running Excel instance and records each one as a
' telemetry tag, such as separators, languages and loaded add-ins. The Excel Application given to
' the constructor is the only state, and every instance method reads it. Each Excel read goes
' through ExcelTrier, and a failed or empty read becomes a "Could not" tag rather than an
' exception. TryToReportToExceptionless is a separate shared entry point that submits an exception
' directly.
Imports Exceptionless
Imports ExcelManager
Imports ModelMakerEngine
Imports NetOffice.ExcelApi

Friend Class telemetryHandler

    Dim _xlApp As NetOffice.ExcelApi.Application

    Friend Sub New(xlapp As NetOffice.ExcelApi.Application)
        _xlApp = xlapp
    End Sub

    ''' <summary>
    ''' The empty catch drops any failure inside the reporting client, so a call from an error
    ''' handler cannot raise a second exception.
    ''' </summary>
    Friend Shared Sub TryToReportToExceptionless(excep As Exception)
        Try
            Exceptionless.ExceptionlessClient.Default.SubmitException(excep)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only whether useSysSep has a value matters: Nothing records that the separators are
    ''' unreadable and skips reading Excel, while True and False both call tagExcelSeparators.
    ''' </summary>
    Friend Sub addExceptionlessReportingTags(useSysSep As Boolean?)
        Telemetry.SetTag("DRATAREX ID: " & ModelMakerOptions.UniqueID)
        Telemetry.SetTag("Current system language: " & Globalization.CultureInfo.CurrentCulture.ThreeLetterWindowsLanguageName)

        tagSystemSeparators()

        If Not useSysSep.HasValue Then
            Telemetry.SetTag("Could not read the Excel separators")
        Else
            tagExcelSeparators()
        End If

        Try
            ' ExcelTrier makes the call, and the surrounding Try turns anything it still throws
            ' into a tag carrying the exception message.
            Dim xlUILanguage As String = ExcelTrier.tryExcelFunction(Function() getExcelUILanguage(), False, True)
            If String.IsNullOrEmpty(xlUILanguage) Then
                Telemetry.SetTag("Could not determine Excel UI language")
            Else
                Telemetry.SetTag("Excel UI language: " & xlUILanguage)
            End If
        Catch ex As Exception
            Telemetry.SetTag("Could not determine Excel UI language because of an exception: " & ex.Message)
        End Try
        'Add a tag for the list of active addins- can help in situations where a "rogue" addin in causing errors
        Try
            Dim xlAddIns As String = ExcelTrier.tryExcelFunction(Function() getListOfAddIns, False, True)
            If String.IsNullOrEmpty(xlAddIns) Then
                Telemetry.SetTag("Could not determine Excel add-ins")
            Else
                Telemetry.SetTag("Excel installed add-ins: " & xlAddIns)
            End If
        Catch ex As Exception
            Telemetry.SetTag("Could not determine Excel add-ins because of an exception: " & ex.Message)
        End Try

        If ModelMakerOptions.AllowReportUserName Then
            Try
                Dim userName As String = ExcelTrier.getUserName(_xlApp)
                If String.IsNullOrEmpty(userName) Then
                    Telemetry.SetTag("Could not find user name")
                Else
                    Telemetry.SetTag("User name: " & userName)
                End If
            Catch ex As Exception
                Telemetry.SetTag("Could not find user name because of an exception: " & ex.Message)
            End Try
        Else
            Telemetry.SetTag("Not allowed to report user name")
        End If

        Dim dirSep As Char = IO.Path.DirectorySeparatorChar
        If String.IsNullOrEmpty(dirSep) Then
            Telemetry.SetTag("Could not determine the directory separator")
        Else
            Telemetry.SetTag("Directory separator: " & dirSep)
        End If

        Dim VolSep As Char = IO.Path.VolumeSeparatorChar
        If String.IsNullOrEmpty(VolSep) Then
            Telemetry.SetTag("Could not determine the volume separator")
        Else
            Telemetry.SetTag("Volume separator: " & VolSep)
        End If

    End Sub

    ''' <summary>
    ''' Builds one string of "Name : FullName; " entries, e.g. two add-ins give "A : C:\A.xll; B :
    ''' C:\B.xla; " with a trailing separator; a missing or empty collection yields "", which the
    ''' caller tags as undetermined.
    ''' </summary>
    Private Function getListOfAddIns() As String
        Dim installedAddIns As AddIns = _xlApp.AddIns
        If installedAddIns Is Nothing Then Return ""
        Dim addInNames As New Text.StringBuilder
        For Each ai In installedAddIns
            addInNames.Append(ai.Name & " : " & ai.FullName & "; ")
        Next
        Return addInNames.ToString
    End Function

    Private Function getExcelUILanguage() As String
        ' Returns the numeric language ID converted to text, not a language name.
        Return _xlApp.LanguageSettings.LanguageID(NetOffice.OfficeApi.Enums.MsoAppLanguageID.msoLanguageIDUI).ToString
    End Function

    Private Shared Sub tagSystemSeparators()
        Telemetry.SetTag("Current system decimal separator : " & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        Telemetry.SetTag("Current system thousands separator : " & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
    End Sub

    Private Sub tagExcelSeparators()
        Dim xlDecSep As String = ExcelTrier.tryExcelFunction(Function() _xlApp.DecimalSeparator, False, True)
        Dim xlThsSep As String = ExcelTrier.tryExcelFunction(Function() _xlApp.ThousandsSeparator, False, True)
        ' If either Excel separator is missing, only the one failure tag is written, with the same
        ' text used when useSysSep has no value.
        If String.IsNullOrEmpty(xlDecSep) OrElse String.IsNullOrEmpty(xlThsSep) Then
            Telemetry.SetTag("Could not read the Excel separators")
        Else
            Telemetry.SetTag("Excel decimal point: " & xlDecSep)
            Telemetry.SetTag("Excel thousands separator: " & xlThsSep)
        End If
    End Sub


End Class
