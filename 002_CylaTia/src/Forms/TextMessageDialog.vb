Imports System.Drawing
Imports System.Windows.Forms

Namespace Forms

    ''' <summary>
    ''' A dialog that shows a longer text read-only, with an OK button.
    ''' </summary>
    Public Class TextMessageDialog
        Inherits Form

        Public Sub New(ByVal Title As String, ByVal Message As String, ByVal Size As Size, ByVal AllowResize As Boolean)
            Text = Title
            ClientSize = Size
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = If(AllowResize, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
            MinimizeBox = False
            MaximizeBox = AllowResize
            ShowInTaskbar = False

            Dim MessageBox As New TextBox()
            MessageBox.Multiline = True
            MessageBox.ReadOnly = True
            MessageBox.ScrollBars = ScrollBars.Vertical
            MessageBox.Dock = DockStyle.Fill
            MessageBox.Text = Message.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)

            Dim OKButton As New Button()
            OKButton.Text = "OK"
            OKButton.DialogResult = DialogResult.OK
            OKButton.Dock = DockStyle.Bottom
            AcceptButton = OKButton
            CancelButton = OKButton

            Controls.AddRange(New Control() {MessageBox, OKButton})
        End Sub

    End Class

End Namespace
