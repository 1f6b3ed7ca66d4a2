''' <summary>
''' Stages of a log download and of processing the file it produces.
''' </summary>
Public Enum DownloadLogStatusEnum

    None = 0
    StartLogDownload = 1
    FinishedLogDownload = 2
    StartProcessFile = 3
    FinishedProcessFile = 4
    NoLogs = 5

End Enum
