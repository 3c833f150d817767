' Exposes GDI region and object functions from gdi32.dll to managed code. SelectObject and
' CombineRgn take Long handles, wrap them in IntPtr, call private native declarations and widen
' the native result back to Long. Handles from CreateRectRgn or CreateRoundRectRgn can be merged
' with CombineRgn using the RGN_ mode constants, and DeleteObject releases them.
Imports System.Runtime.InteropServices

Public Class GDI32Wrappers
	<DllImport("gdi32.dll", EntryPoint:="CreateRectRgn")>
	Public Shared Function CreateRectRgn(X1 As Integer, Y1 As Integer, X2 As Integer, Y2 As Integer) As Integer

	End Function

	<DllImport("gdi32.dll", EntryPoint:="CreateRoundRectRgn")>
	Public Shared Function CreateRoundRectRgn(X1 As Integer, Y1 As Integer, X2 As Integer, Y2 As Integer, _
	  EllipseWidth As Integer, EllipseHeight As Integer) As Integer
	End Function


	<DllImport("gdi32.dll", EntryPoint:="SelectObject")>
	Private Shared Function SelectObjectNative(hdc As IntPtr, hObject As IntPtr) As IntPtr
	End Function

	Public Shared Function SelectObject(hdc As Long, hObject As Long) As Long
		' New IntPtr(Long) throws OverflowException in a 32-bit process when the value does not
		' fit in 32 bits.
		Return SelectObjectNative(New IntPtr(hdc), New IntPtr(hObject)).ToInt64()
	End Function

	<DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
	Public Shared Function DeleteObject(hObject As IntPtr) As IntPtr
	End Function

	<DllImport("gdi32.dll", EntryPoint:="CombineRgn")>
	Private Shared Function CombineRgnNative(hDestRgn As IntPtr, hSrcRgn1 As IntPtr, hSrcRgn2 As IntPtr, nCombineMode As Integer) As Integer
	End Function

	Public Shared Function CombineRgn(hDestRgn As Long, hSrcRgn1 As Long, hSrcRgn2 As Long, nCombineMode As Long) As Long
		' CInt throws OverflowException for a mode outside Integer range; the RGN_ constants, 1 to
		' 5, always fit.
		Return CombineRgnNative(New IntPtr(hDestRgn), New IntPtr(hSrcRgn1), New IntPtr(hSrcRgn2), CInt(nCombineMode))
	End Function

	Public Const RGN_AND As Integer = 1, RGN_COPY As Integer = 5, RGN_OR As Integer = 2, RGN_XOR As Integer = 3, RGN_DIFF As Integer = 4
End Class
