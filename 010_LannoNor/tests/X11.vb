Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Mouse clicks on the program's window through the X server the tests run under (DISPLAY of
''' xvfb-run): the events are sent to the window under the point, as the pointer would give them.
''' Only libX11 is used, which the window toolkit of Mono needs anyway.
''' </summary>
Friend NotInheritable Class X11

    Private Const LibX11 As String = "libX11.so.6"
    Private Const ButtonPress As Integer = 4
    Private Const ButtonRelease As Integer = 5
    Private Const MotionNotify As Integer = 6
    Private Const ButtonPressMask As Long = 1L << 2
    Private Const ButtonReleaseMask As Long = 1L << 3
    Private Const PointerMotionMask As Long = 1L << 6
    Private Const Button1Mask As UInteger = 1UI << 8

    ''' <summary>XButtonEvent (and XMotionEvent, whose layout is the same up to is_hint), padded to the size of an XEvent.</summary>
    <StructLayout(LayoutKind.Sequential, Size:=192)>
    Private Structure XButtonEvent
        Public type As Integer
        Public serial As IntPtr
        Public send_event As Integer
        Public display As IntPtr
        Public window As IntPtr
        Public root As IntPtr
        Public subwindow As IntPtr
        Public time As IntPtr
        Public x As Integer
        Public y As Integer
        Public x_root As Integer
        Public y_root As Integer
        Public state As UInteger
        Public button As UInteger
        Public same_screen As Integer
    End Structure

    <DllImport(LibX11)> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XDefaultRootWindow(ByVal display As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Shared Function XQueryTree(ByVal display As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As UInteger) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XFetchName(ByVal display As IntPtr, ByVal w As IntPtr, ByRef name As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XFree(ByVal data As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XTranslateCoordinates(ByVal display As IntPtr, ByVal src As IntPtr, ByVal dest As IntPtr, ByVal x As Integer, ByVal y As Integer, ByRef destX As Integer, ByRef destY As Integer, ByRef child As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XGetGeometry(ByVal display As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef x As Integer, ByRef y As Integer, ByRef width As UInteger, ByRef height As UInteger, ByRef border As UInteger, ByRef depth As UInteger) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XSendEvent(ByVal display As IntPtr, ByVal w As IntPtr, ByVal propagate As Integer, ByVal mask As IntPtr, ByRef ev As XButtonEvent) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XFlush(ByVal display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Opens a menu of the window whose title starts with titleStart (the menu's title at menuAt,
    ''' from the window's top left) and clicks the item that is fromBottom-th from the bottom of its
    ''' drop-down (1 = the last one). False when the window or the drop-down was not found.
    ''' </summary>
    Public Shared Function ChooseMenuItem(ByVal titleStart As String, ByVal menuAt As Point, ByVal fromBottom As Integer) As Boolean
        Dim d As IntPtr = XOpenDisplay(IntPtr.Zero)
        If d = IntPtr.Zero Then Return False
        Try
            Dim root As IntPtr = XDefaultRootWindow(d)
            Dim main As IntPtr = TopLevel(d, root, titleStart)
            If main = IntPtr.Zero Then Return False
            Dim origin As Point = ScreenPosition(d, root, main)
            ' The drop-down opens below the menu title, over the window: a top-level window of its own
            ' (still open when an earlier click on its item was missed).
            Dim below As New Point(origin.X + menuAt.X + 10, origin.Y + menuAt.Y + 25)
            Dim open As IntPtr = TopAt(d, root, below.X, below.Y)
            If open = IntPtr.Zero OrElse open = main Then Click(d, root, origin.X + menuAt.X, origin.Y + menuAt.Y)

            Dim sw As Stopwatch = Stopwatch.StartNew
            Dim dropDown As IntPtr = IntPtr.Zero
            Do
                Threading.Thread.Sleep(200)
                Dim top As IntPtr = TopAt(d, root, below.X, below.Y)
                If top <> IntPtr.Zero AndAlso top <> main Then dropDown = top
            Loop While dropDown = IntPtr.Zero AndAlso sw.Elapsed.TotalSeconds < 10
            If dropDown = IntPtr.Zero Then Return False
            Threading.Thread.Sleep(300) ' its items laid out

            Dim at As Point = ScreenPosition(d, root, dropDown)
            Dim r As IntPtr, x, y As Integer, w, h, b, depth As UInteger
            XGetGeometry(d, dropDown, r, x, y, w, h, b, depth)
            ' Items are about 21 pixels high; the drop-down has a few pixels of border below the last.
            Click(d, root, at.X + 30, at.Y + CInt(h) - 14 - (fromBottom - 1) * 21)
            Return True
        Finally
            XCloseDisplay(d)
        End Try
    End Function

    ''' <summary>The top-level window whose title starts with titleStart, or zero.</summary>
    Private Shared Function TopLevel(ByVal d As IntPtr, ByVal root As IntPtr, ByVal titleStart As String) As IntPtr
        Dim r, parent, children As IntPtr
        Dim count As UInteger
        If XQueryTree(d, root, r, parent, children, count) = 0 Then Return IntPtr.Zero
        Try
            For i As Integer = 0 To CInt(count) - 1
                Dim w As IntPtr = Marshal.ReadIntPtr(children, i * IntPtr.Size)
                Dim p As IntPtr = IntPtr.Zero
                If XFetchName(d, w, p) <> 0 AndAlso p <> IntPtr.Zero Then
                    Dim name As String = Marshal.PtrToStringAnsi(p)
                    XFree(p)
                    If name.StartsWith(titleStart, StringComparison.Ordinal) Then Return w
                End If
            Next
        Finally
            If children <> IntPtr.Zero Then XFree(children)
        End Try
        Return IntPtr.Zero
    End Function

    Private Shared Function ScreenPosition(ByVal d As IntPtr, ByVal root As IntPtr, ByVal w As IntPtr) As Point
        Dim x, y As Integer
        Dim child As IntPtr
        XTranslateCoordinates(d, w, root, 0, 0, x, y, child)
        Return New Point(x, y)
    End Function

    ''' <summary>The top-level (mapped) window at a point of the screen, or zero.</summary>
    Private Shared Function TopAt(ByVal d As IntPtr, ByVal root As IntPtr, ByVal x As Integer, ByVal y As Integer) As IntPtr
        Dim lx, ly As Integer
        Dim child As IntPtr
        XTranslateCoordinates(d, root, root, x, y, lx, ly, child)
        Return child
    End Function

    ''' <summary>Moves to a point of the screen and clicks the first button there, on the innermost window.</summary>
    Private Shared Sub Click(ByVal d As IntPtr, ByVal root As IntPtr, ByVal x As Integer, ByVal y As Integer)
        Dim target As IntPtr = root
        Dim lx As Integer = x, ly As Integer = y
        Do
            Dim child As IntPtr
            Dim cx, cy As Integer
            XTranslateCoordinates(d, root, target, x, y, cx, cy, child)
            lx = cx
            ly = cy
            If child = IntPtr.Zero Then Exit Do
            target = child
        Loop
        For Each ev As Integer() In {New Integer() {MotionNotify, CInt(PointerMotionMask)}, New Integer() {ButtonPress, CInt(ButtonPressMask)}, New Integer() {ButtonRelease, CInt(ButtonReleaseMask)}}
            Dim e As New XButtonEvent With {
                .type = ev(0), .display = d, .window = target, .root = root, .x = lx, .y = ly, .x_root = x, .y_root = y,
                .same_screen = 1, .button = If(ev(0) = MotionNotify, 0UI, 1UI), .state = If(ev(0) = ButtonRelease, Button1Mask, 0UI)}
            XSendEvent(d, target, 1, New IntPtr(ev(1)), e)
            XFlush(d)
            Threading.Thread.Sleep(200)
        Next
    End Sub

End Class
