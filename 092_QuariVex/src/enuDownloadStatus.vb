Option Strict Off
Option Explicit On

''' <summary>
''' What CBatchDownload's DownloadStatus event reports about a batch download.
''' </summary>
Public Enum enuDownloadStatus
    enuMessage
    enuLoginSuccess
    enuLoginFailed
    enuInternetProblem
    enuFileDoesNotExist
    enuDownloadComplete
    enuDownloadCancelled
    enuError
End Enum

''' <summary>
''' What CBatchDownload reports while it applies the downloaded files to the history.
''' </summary>
Public Enum enuHistoryUpdateStatus
    enuMessage
    enuUpdateStatusProgress
    enuComplete
    enuCancelled
    enuError
End Enum
