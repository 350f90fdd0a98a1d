''' <summary>
''' Shows the card holder's current address from the selected applet.
''' </summary>
Friend Class AddressNow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the address into the form. On a failed read it reports the error and returns False.
    ''' </summary>
    Public Function setData() As Boolean
        Dim rc As Short
        Dim err_code As Integer
        Dim raw_data As String
        ' The same read as the last field of Button2_Click: block 0, offset 5497, 160 bytes.
        raw_data = Space(160 + 16)
        rc = Read_Data(m_card_type, 0, 5497, 160, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Return False
        End If
        txtAddress.Text = Trim(raw_data)
        Return True
    End Function
End Class
