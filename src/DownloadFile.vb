''' <summary>
''' Describes one manifest file entry: its path, its hash text and its byte size, held as Int64.
''' </summary>
Public Class DownloadFile

    Public v_filename As String
    Public v_hash As String
    Public v_size As Int64

End Class
