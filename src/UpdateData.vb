''' <summary>
''' Update manifest: program name, version text, executable name and the DownloadFile entries to
''' fetch.
''' </summary>
Public Class UpdateData

    Public v_name As String
    Public v_version As String
    Public v_executable As String
    Public v_files As List(Of DownloadFile)

End Class
