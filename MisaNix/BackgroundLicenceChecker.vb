' BackgroundWorker subclass that adds one Boolean flag, DLLExceptionOccurred, for its callers.
Imports System.ComponentModel
Imports Cryptlex
Imports Exceptionless


Class BackgroundLicenceChecker
    Inherits BackgroundWorker


    Property DLLExceptionOccurred As Boolean

End Class
