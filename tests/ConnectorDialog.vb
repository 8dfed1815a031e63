Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Closes another process's top-level window on this X display (Xvfb) by its title, the way a
''' window manager's close button does (WM_DELETE_WINDOW), so a test can answer a message box.
''' </summary>
Friend Module ConnectorDialog

    <DllImport("libX11.so.6")> Private Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XCloseDisplay(display As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XDefaultRootWindow(display As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XQueryTree(display As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef n As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFetchName(display As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFree(data As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XInternAtom(display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XSendEvent(display As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ev As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFlush(display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Polls the display's windows every 200 ms until one named exactly title is found, asks it to
    ''' close with WM_DELETE_WINDOW and returns True. It returns False once timeoutMs passes with no
    ''' match. Windows whose name cannot be fetched are skipped.
    ''' </summary>
    Public Function CloseWindow(title As String, timeoutMs As Integer) As Boolean
        ' A null name makes Xlib use the DISPLAY environment variable, so the tests must run with
        ' DISPLAY set to the same server the connector draws on.
        Dim d As IntPtr = XOpenDisplay(IntPtr.Zero)
        Try
            Dim until As DateTime = DateTime.Now.AddMilliseconds(timeoutMs)
            While DateTime.Now < until
                Dim root, parent, children As IntPtr
                Dim n As Integer
                ' Only direct children of the root window are listed, so the title has to be on a
                ' top-level window. The children array belongs to Xlib and is freed on both the
                ' match path and the retry path.
                XQueryTree(d, XDefaultRootWindow(d), root, parent, children, n)
                For i = 0 To n - 1
                    Dim w As IntPtr = Marshal.ReadIntPtr(children, i * IntPtr.Size)
                    Dim namePtr As IntPtr
                    If XFetchName(d, w, namePtr) <> 0 AndAlso namePtr <> IntPtr.Zero Then
                        Dim name As String = Marshal.PtrToStringAnsi(namePtr)
                        XFree(namePtr)
                        If name = title Then
                            ' XClientMessageEvent: type, serial, send_event, display, window, message_type, format, data.l(0)
                            Dim ev As IntPtr = Marshal.AllocHGlobal(192)
                            ' The buffer is zeroed so that fields not written below stay 0, such
                            ' as the serial at offset 8 and the rest of data.l. The offsets assume
                            ' the 64-bit layout with 8-byte longs and pointers, and 192 bytes
                            ' covers the whole XEvent union.
                            For b = 0 To 191 : Marshal.WriteByte(ev, b, 0) : Next
                            ' 33 is ClientMessage in X.h. Format 32 at offset 48 makes data hold
                            ' longs, so data.l(0) at offset 56 carries the WM_DELETE_WINDOW atom.
                            Marshal.WriteInt32(ev, 0, 33)
                            Marshal.WriteInt32(ev, 16, 1)
                            Marshal.WriteIntPtr(ev, 24, d)
                            Marshal.WriteIntPtr(ev, 32, w)
                            Marshal.WriteIntPtr(ev, 40, XInternAtom(d, "WM_PROTOCOLS", False))
                            Marshal.WriteInt32(ev, 48, 32)
                            Marshal.WriteIntPtr(ev, 56, XInternAtom(d, "WM_DELETE_WINDOW", False))
                            ' With propagate False and an empty event mask, the server delivers
                            ' the event to the client that created w. XFlush sends it at once.
                            XSendEvent(d, w, False, IntPtr.Zero, ev)
                            XFlush(d)
                            Marshal.FreeHGlobal(ev)
                            XFree(children)
                            Return True
                        End If
                    End If
                Next
                If children <> IntPtr.Zero Then XFree(children)
                Thread.Sleep(200)
            End While
            Return False
        Finally
            XCloseDisplay(d)
        End Try
    End Function

End Module
