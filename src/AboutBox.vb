''' <summary>
''' The About dialog: shows what the assembly says of itself, and, while AppDetailsButton is True,
''' a button that lists the loaded assemblies and their versions.
''' </summary>
Friend Class AboutBox

    ''' <summary>
    ''' Reads and writes btnDetails.Visible directly, so the value holds whether it is set before or
    ''' after the form loads.
    ''' </summary>
    Public Property AppDetailsButton() As Boolean
        Get
            Return btnDetails.Visible
        End Get
        Set(ByVal value As Boolean)
            btnDetails.Visible = value
        End Set
    End Property

    Private Sub AboutBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.NetworkedQ
        Me.Text = "About " & My.Application.Info.Title
        LabelProductName.Text = My.Application.Info.ProductName
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
        LabelCopyright.Text = My.Application.Info.Copyright
        TextBoxDescription.Text = My.Application.Info.Description
    End Sub

    Private Sub btnDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetails.Click
        Dim details As New System.Text.StringBuilder
        ' One line per assembly loaded in the current application domain at the moment of the
        ' click, name and version four spaces apart; each click rebuilds the whole list.
        For Each asm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            details.AppendLine(asm.GetName().Name & "    " & asm.GetName().Version.ToString)
        Next
        ' Overwrites the assembly description that Load put in the same box, and nothing puts it
        ' back.
        TextBoxDescription.Text = details.ToString
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub
End Class
