Imports System

''' <summary>
''' Lightweight COM-visible interface that wraps a subset of the Calmeto automation API.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("2A6BCB41-54B7-4E22-9532-771762D2669B")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface ICalmetoApi

    ''' <summary>Version number of the COM interface.</summary>
    ReadOnly Property ApiVersion As Integer

    ''' <summary>Version of the Calmeto macro language.</summary>
    ReadOnly Property LanguageVersion As String

    ''' <summary>True if a model is currently open.</summary>
    ReadOnly Property IsModelOpen As Boolean

    ''' <summary>Submit a full .dratarex model. Returns a submission ID.</summary>
    Function SubmitModel(dratarexText As String, replaceExisting As Boolean, withPreview As Boolean) As Long

    ''' <summary>Poll the status of a submitted model.</summary>
    Function GetStatus(submissionId As Long) As String

    ''' <summary>Get structured JSON output from a validate-only submission.</summary>
    Function GetValidationJson(submissionId As Long) As String

    ''' <summary>Get human-readable text output from any submission.</summary>
    Function GetValidationText(submissionId As Long) As String
End Interface
