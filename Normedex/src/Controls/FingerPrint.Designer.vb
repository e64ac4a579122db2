Namespace Controls
Partial Class FingerPrint

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Dim WithEvents tmrCheck As System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        tmrCheck = New System.Windows.Forms.Timer(components)
        tmrCheck.Interval = 1000
    End Sub

End Class
End Namespace
