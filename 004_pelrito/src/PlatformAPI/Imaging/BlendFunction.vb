Imports System.Runtime.InteropServices

Namespace PlatformAPI.Imaging
    ''' <summary>
    ''' The native BLENDFUNCTION, passed by value: BlendOp 0 is source-over, SourceConstantAlpha the
    ''' constant alpha, AlphaFormat 1 reads per-pixel alpha.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BlendFunction
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure
End Namespace
