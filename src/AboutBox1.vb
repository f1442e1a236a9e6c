''' <summary>
''' Fills its labels from the application's assembly info and from PortNumber when the box loads, so
''' the caller sets PortNumber before showing it; OK closes the box.
''' </summary>
Public NotInheritable Class AboutBox1

    ''' <summary>
    ''' The port the AirPlay server listens on, shown in the box.
    ''' </summary>
    Public PortNumber As Integer

    Private Sub AboutBox1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "About " & My.Application.Info.Title
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
        ' A later change to PortNumber is not shown.
        Me.LabelPort.Text = "AirPlay server listening on port " & PortNumber.ToString
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
