' Declares platform-invoke signatures for two native alpha-blend functions, one bound to
' coredll.dll and one to gdi32.dll, each taking destination and source rectangles plus a
' BlendFunction structure.
Imports System.Drawing.Drawing2D
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing.Imaging


Namespace PlatformAPI.Imaging
    Public Class DrawingAPI

#Region "Bit Blit Constants"
        Public Const SRCCOPY As UInt32 = 13369376
#End Region

#Region "Native Methods"
        ''' <summary>
        ''' The library is loaded only when this is first called, so on a system without coredll.dll
        ''' the call throws, which DrawAlpha catches.
        ''' </summary>
        <DllImport("coredll.dll", EntryPoint:="AlphaBlend")> _
        Public Shared Function AlphaBlend(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, _
            ByVal nWidthDst As Integer, ByVal nHeightDst As Integer, ByVal hdcSrc As IntPtr, _
            ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal nWidthSrc As Integer, _
            ByVal nHeightSrc As Integer, ByVal blendFunction As BlendFunction) As Boolean
        End Function

        ''' <summary>
        ''' Separate source and destination sizes allow stretching, but AlphaBlend passes the
        ''' bitmap's own size for both.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="GdiAlphaBlend")> _
        Public Shared Function GdiAlphaBlend(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, _
            ByVal nWidthDst As Integer, ByVal nHeightDst As Integer, ByVal hdcSrc As IntPtr, _
            ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal nWidthSrc As Integer, _
            ByVal nHeightSrc As Integer, ByVal blendFunction As BlendFunction) As Boolean

        End Function
#End Region
    End Class
End Namespace
