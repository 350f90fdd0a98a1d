''' <summary>
''' Shows the card holder's photo from the selected applet. Closing it shows frmReadData_OPER again.
''' </summary>
Friend Class frmGetImages
    Inherits System.Windows.Forms.Form

    Private Sub frmGetImages_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim rc As Short
        Dim err_code As Integer
        ' The JPEG photo lies in block 0 at offset 379, at most 5118 bytes.
        Dim photo(5117) As Byte
        rc = Read_Data(m_card_type, 0, 379, 5118, photo, err_code)
        If rc <> DRV_OK Then
            error_msg("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        picPhoto.Image = System.Drawing.Image.FromStream(New System.IO.MemoryStream(photo))
    End Sub

    Private Sub frmGetImages_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        frmReadData_OPER.Show()
    End Sub
End Class
