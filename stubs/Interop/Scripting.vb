' Stand-in for the Scripting runtime's FileSystemObject (scrrun.dll, a COM library). The service
' only creates one and calls nothing on it.
Namespace Scripting

    Public Class FileSystemObject
    End Class

End Namespace
