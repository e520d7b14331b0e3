' Stand-in for Microsoft.WindowsMobile.Status.ChangeEventArgs (Windows Mobile system state notifications).
Namespace Microsoft.WindowsMobile.Status

    Public Class ChangeEventArgs
        Inherits EventArgs
    End Class

End Namespace
