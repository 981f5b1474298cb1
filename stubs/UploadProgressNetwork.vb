' Stand-in for My.Computer.Network.UploadFile with showUI True. Mono's Visual Basic run-time
' library throws a NullReferenceException while it builds the progress dialog of that call, so
' nothing is uploaded. This Network hands the upload to the library's own UploadFile with showUI
' False and, when showUI is True, shows a plain progress window while it runs.
Namespace My
    Partial Friend Class MyComputer
        Private ReadOnly UploadNetwork As New UploadProgressNetwork

        Public Shadows ReadOnly Property Network As UploadProgressNetwork
            Get
                Return UploadNetwork
            End Get
        End Property
    End Class

    Friend Class UploadProgressNetwork
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub UploadFile(ByVal sourceFileName As String, ByVal address As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer)
            Dim ProgressForm As Form = Nothing
            If showUI Then
                ProgressForm = New Form With {.Text = "文件上传", .Width = 400, .Height = 90, .StartPosition = FormStartPosition.CenterScreen}
                ProgressForm.Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Top})
                ProgressForm.Controls.Add(New Label With {.Text = sourceFileName, .Dock = DockStyle.Bottom})
                ProgressForm.Show()
                Application.DoEvents()
            End If
            Try
                MyBase.UploadFile(sourceFileName, address, userName, password, False, connectionTimeout)
            Finally
                If ProgressForm IsNot Nothing Then ProgressForm.Close()
            End Try
        End Sub
    End Class
End Namespace
