' Stand-in for the presentation server DP11ENT.Application, an outside host program that can't
' be had here. It holds only the member that Module1 calls: the offline copy it makes is a plain
' copy of the input's bytes.
<ProgId("DP11ENT.Application")>
Public Class Application
    Public Function CreateOfflinePresentation(ByVal inputFile As String, ByVal outputDir As String) As String
        Dim offline As String = Path.Combine(outputDir, Path.GetRandomFileName())
        File.Copy(inputFile, offline)
        Return offline
    End Function
End Class
