''' <summary>
''' Shows a form holding a FingerPrint control, polls the reader and writes what the control raises
''' to the console. The About box that comes first is closed with its Close button.
''' </summary>
Module Program
    Private WithEvents Finger As FingerPrint
    Private FirstTemplate As Byte()

    Sub Main()
        ' The constructor below shows an About box that waits for a click, and this Windows Forms
        ' timer only ticks on this thread's message loop, so it can fire only while that box is
        ' pumping messages; each second it looks for the box and clicks Close.
        Dim closer As New Timer()
        closer.Interval = 1000
        AddHandler closer.Tick, AddressOf ClickClose
        closer.Start()
        Finger = New FingerPrint()
        ' The constructor has returned once the box is closed, so the timer is dropped, and any
        ' About box shown later is left to the user.
        closer.Dispose()

        Dim window As New Form()
        window.Text = "FingerPrint example"
        window.ClientSize = Finger.Size
        window.Controls.Add(Finger)
        ' Enabling starts the polling; the handlers below then run on this thread while
        ' Application.Run pumps the window's messages.
        Finger.Enabled = True
        Console.WriteLine("Polling the reader; close the window or press Ctrl+C to stop.")
        Application.Run(window)
    End Sub

    Private Sub ClickClose(ByVal sender As Object, ByVal e As EventArgs)
        For Each open As Form In Application.OpenForms
            If TypeOf open Is Normedex.AboutForm AndAlso open.Visible Then
                Console.WriteLine("About box: clicking Close.")
                open.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Close").PerformClick()
                Return
            End If
        Next
    End Sub

    Private Sub Finger_FingerIn() Handles Finger.FingerIn
        Dim template As Byte() = Finger.TemplateData
        ' The first template seen is kept, so the first finger is checked against itself and every
        ' later one against that first finger.
        If FirstTemplate Is Nothing Then FirstTemplate = template
        Console.WriteLine("FingerIn: template of {0} bytes; matches the first finger: {1}",
                          template.Length, Finger.VerifyFinger(FirstTemplate))
    End Sub

    Private Sub Finger_FingerOut() Handles Finger.FingerOut
        Console.WriteLine("FingerOut")
    End Sub

    Private Sub Finger_Errors(ByVal Number As Integer, ByVal Description As String) Handles Finger.Errors
        Console.WriteLine("Errors {0}: {1}", Number, Description)
    End Sub
End Module
