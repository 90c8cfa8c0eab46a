''' <summary>
''' Plain data holder describing a program's install details and files to download, with two
''' parameterless callbacks; FilesToDownload starts as Nothing and holds no duplicates.
''' </summary>
Public Class ProgramInfo
    Public Name As String
    Public FriendlyName As String
    Public ProgramVersion As String
    Public InstallDirectory As String
    Public InstallFileName As String
    Public FilesToDownload As HashSet(Of String)
    Public ReleaseType As String
    Public OnStartAction As Action
    Public OnFinishAction As Action
End Class
