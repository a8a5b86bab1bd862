' Stand-in for the COM class Scripting.FileSystemObject, which this machine does not have. Mono's
' CreateObject finds it by its ProgId. Only FileExists, the one member the control calls, answering
' from the file system.
<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    Public Function FileExists(ByVal FileSpec As String) As Boolean
        Return File.Exists(FileSpec)
    End Function
End Class
