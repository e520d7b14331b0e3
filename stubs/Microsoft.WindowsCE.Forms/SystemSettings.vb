' Stand-in for Microsoft.WindowsCE.Forms (SystemSettings.ScreenOrientation of the .NET Compact Framework).
Namespace Microsoft.WindowsCE.Forms

    Public Enum ScreenOrientation
        Angle0 = 0
        Angle90 = 90
    End Enum

    ''' <summary>A desktop screen does not turn: the orientation set is only remembered and read back.</summary>
    Public NotInheritable Class SystemSettings
        Public Shared Property ScreenOrientation As ScreenOrientation = ScreenOrientation.Angle0
    End Class

End Namespace
