''' <summary>
''' Test host: shows RWText boxes on a form under Xvfb and hands them input the way Mono lets a
''' test do it: characters and keys through RWText's own key handlers, window messages through its
''' WndProc, clipboard text from another X client (xclip), as a user copies it from another program.
''' </summary>
Friend Module FormHost
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal revertTo As Integer, ByVal time As IntPtr) As Integer
    Private Declare Function XFlush Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Private m_Display As IntPtr

    ''' <summary>
    ''' Shows the boxes one under another, gives the form the input focus as a window manager
    ''' does when it is clicked, and focuses the first box.
    ''' </summary>
    Public Function ShowForm(ByVal ParamArray boxes As Control()) As Form
        Dim form As New Form
        For i As Integer = 0 To boxes.Length - 1
            boxes(i).Top = i * 30
            form.Controls.Add(boxes(i))
        Next
        form.Show()
        If m_Display = IntPtr.Zero Then m_Display = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(m_Display, form.Handle, 2, IntPtr.Zero)
        XFlush(m_Display)
        Pump()
        boxes(0).Focus()
        Pump()
        Return form
    End Function

    Public Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    ''' <summary>Types each character through RWText.OnKeyPress.</summary>
    Public Sub Press(ByVal box As RWText, ByVal text As String)
        For Each ch As Char In text
            CallProtected(box, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
    End Sub

    ''' <summary>
    ''' A key as the system sends it: KeyDown, then KeyPress with the character it makes, if any,
    ''' unless KeyDown suppressed it. Returns the KeyPress arguments, or Nothing when none followed.
    ''' </summary>
    Public Function Key(ByVal box As RWText, ByVal keyData As Keys, Optional ByVal ch As Char = Nothing) As KeyPressEventArgs
        Dim down As New KeyEventArgs(keyData)
        CallProtected(box, "OnKeyDown", down)
        If down.SuppressKeyPress OrElse ch = Nothing Then Return Nothing
        Dim press As New KeyPressEventArgs(ch)
        CallProtected(box, "OnKeyPress", press)
        Return press
    End Function

    Public Sub CallProtected(ByVal box As RWText, ByVal name As String, ByVal arg As Object)
        GetType(RWText).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box, New Object() {arg})
    End Sub

    ''' <summary>Delivers a window message to the box, as the system would.</summary>
    Public Sub Deliver(ByVal box As RWText, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr)
        CallProtected(box, "WndProc", Message.Create(box.Handle, msg, wParam, lParam))
        Pump()
    End Sub

    ''' <summary>Puts text on the clipboard from another X client, as UTF8_STRING.</summary>
    Public Sub CopyFromOtherProgram(ByVal text As String)
        Dim info As New Diagnostics.ProcessStartInfo("xclip", "-selection clipboard -t UTF8_STRING")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        Using xclip = Diagnostics.Process.Start(info)
            xclip.StandardInput.Write(text)
            xclip.StandardInput.Close()
            xclip.WaitForExit()
        End Using
        Pump()
    End Sub

    ''' <summary>
    ''' Runs the form in its own message loop, as a program does, doing one step on each timer
    ''' tick, then closes it.
    ''' </summary>
    Public Sub RunSteps(ByVal form As Form, ByVal ParamArray steps As Action())
        Dim index As Integer = 0
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   If index < steps.Length Then
                                       steps(index)()
                                       index += 1
                                   Else
                                       timer.Stop()
                                       form.Close()
                                   End If
                               End Sub
        timer.Start()
        Application.Run(form)
        timer.Dispose()
    End Sub
End Module
