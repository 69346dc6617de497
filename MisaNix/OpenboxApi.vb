' Gives other add-ins a COM interface, ICalmetoApi, over the shared CalmetoSession so they can
' submit model text and then poll its status and validation results. Each member that reaches the
' session catches every exception and returns a fixed fallback value, so no .NET exception reaches
' the COM caller. Failures from session calls are sent to telemetry, while IsModelOpen falls back
' to False without reporting.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports CalmetoMcp.Core.Abstractions

''' <summary>
''' COM-visible facade that exposes the Openbox core capabilities to other Add-Ins.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
<Guid("82401AFF-7765-4573-81E9-60D967ABEE9B")>
Public Class OpenboxApi
    Implements ICalmetoApi

    Private Const currentApiVersion As Integer = 1

    Public ReadOnly Property ApiVersion As Integer Implements ICalmetoApi.ApiVersion
        Get
            Return currentApiVersion
        End Get
    End Property

    Public ReadOnly Property LanguageVersion As String Implements ICalmetoApi.LanguageVersion
        Get
            Return "0.11"
        End Get
    End Property

    Public ReadOnly Property IsModelOpen As Boolean Implements ICalmetoApi.IsModelOpen
        Get
            Try
                Return CalmetoSession.IsModelOpen
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the identifier from the session's Submit, or 0 when it throws; that identifier is
    ''' what callers pass to GetStatus and the validation getters.
    ''' </summary>
    Public Function SubmitModel(dratarexText As String, replaceExisting As Boolean, withPreview As Boolean) As Long Implements ICalmetoApi.SubmitModel
        Try
            Return CalmetoSession.Instance.Submit(dratarexText, replaceExisting, withPreview)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            Return 0
        End Try
    End Function

    Public Function GetStatus(submissionId As Long) As String Implements ICalmetoApi.GetStatus
        Try
            Return CalmetoSession.Instance.GetStatus(submissionId)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            Return "unknown"
        End Try
    End Function

    Public Function GetValidationJson(submissionId As Long) As String Implements ICalmetoApi.GetValidationJson
        Try
            Return CalmetoSession.Instance.GetValidationJson(submissionId)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            ' Even on failure the caller gets JSON, built by CalmetoSession.ErrorJson from the
            ' ValidationFailed code and the exception message.
            Return CalmetoSession.ErrorJson(ErrorCode.ValidationFailed, ex.Message)
        End Try
    End Function

    Public Function GetValidationText(submissionId As Long) As String Implements ICalmetoApi.GetValidationText
        Try
            Return CalmetoSession.Instance.GetValidationText(submissionId)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            ' The plain-text variant puts "Error: " in front of the exception message.
            Return "Error: " & ex.Message
        End Try
    End Function

End Class
