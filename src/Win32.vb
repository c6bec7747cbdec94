Imports System.Runtime.InteropServices

Namespace Win32

    ''' <summary>
    ''' The gdi32 functions the engine calls, with their constants.
    ''' </summary>
    Public Class GDI

        ''' <summary>GetDeviceCaps index: pixels per logical inch along the width.</summary>
        Public Const LOGPIXELSX As Integer = 88
        ''' <summary>SetBkMode: the background is left as it is.</summary>
        Public Const TRANSPARENT As Integer = 1

        Public Declare Function GetDeviceCaps Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal index As Integer) As Integer
        Public Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As IntPtr
        Public Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
        Public Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal obj As IntPtr) As IntPtr
        Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal obj As IntPtr) As Boolean
        Public Declare Function CreateSolidBrush Lib "gdi32.dll" (ByVal color As Integer) As IntPtr
        Public Declare Function CreatePen Lib "gdi32.dll" (ByVal style As Integer, ByVal width As Integer, ByVal color As Integer) As IntPtr
        Public Declare Function BeginPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
        Public Declare Function EndPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
        Public Declare Function FlattenPath Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean

        ''' <summary>
        ''' With no buffers and a count of 0 it returns the number of points in the path.
        ''' </summary>
        Public Declare Function GetPath Lib "gdi32.dll" (ByVal hdc As IntPtr, <Out()> ByVal points As POINT(), <Out()> ByVal types As Byte(), ByVal count As Integer) As Integer
        Public Declare Function PolyPolygon Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal points As POINT(), ByVal counts As Integer(), ByVal count As Integer) As Boolean

    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

End Namespace
