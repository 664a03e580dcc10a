' Stand-in for the host program's library Mellaria.SAF.SAFCompNET: its messages dialog.
Namespace SAFCompNET

    ''' <summary>Shows the messages of an import or export in a read-only text box.</summary>
    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly mText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Messages"
            Size = New Drawing.Size(600, 400)
            Controls.Add(mText)
        End Sub

        Public Property Messages As String
            Get
                Return mText.Text
            End Get
            Set(value As String)
                mText.Text = value
            End Set
        End Property

    End Class

End Namespace
