' Stand-in for the host's component library Mellaria.SAF.SAFCompNET: the results window that
' shows an import's messages, read-only and scrollable, and closes with OK.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Mellaria.SAF.SAFCompNET
    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly mText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9)}

        Public Sub New()
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Text = "Import"
            ClientSize = New Size(640, 400)
            Controls.Add(mText)
            Controls.Add(ok)
            AcceptButton = ok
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
