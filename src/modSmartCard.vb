''' <summary>
''' The card reader driver's entry points and the state and output helpers that the forms share.
''' </summary>
Module modSmartCard
    ' Return code of every driver call that succeeded.
    Public Const DRV_OK As Short = 0

    ' String arguments are buffers of spaces that the driver fills in place.
    Public Declare Ansi Function List_Reader Lib "smcdrv.dll" (ByVal reader_list As String, ByRef err_code As Integer) As Short
    Public Declare Ansi Function Open_Reader Lib "smcdrv.dll" (ByVal reader_name As String, ByRef card_type As Integer, ByRef err_code As Integer) As Short
    Public Declare Ansi Function Close_Device Lib "smcdrv.dll" (ByRef err_code As Integer) As Short
    Public Declare Ansi Function Select_Applet Lib "smcdrv.dll" (ByVal aid As String, ByRef err_code As Integer) As Short
    Public Declare Ansi Function GetCardInfo Lib "smcdrv.dll" (ByVal version As String, ByVal raw_data As String, ByVal app_id As String, ByVal do_serial As String, ByVal card_service_version As String, ByRef status As Integer) As Short
    Public Declare Ansi Function Read_Data Lib "smcdrv.dll" (ByVal card_type As Integer, ByVal block_id As Integer, ByVal offset As Integer, ByVal size As Integer, ByVal data As String, ByRef err_code As Integer) As Short
    ' The same entry point for binary data, such as the photo, read into a Byte buffer.
    Public Declare Ansi Function Read_Data Lib "smcdrv.dll" (ByVal card_type As Integer, ByVal block_id As Integer, ByVal offset As Integer, ByVal size As Integer, ByVal data() As Byte, ByRef err_code As Integer) As Short
    Public Declare Ansi Function GetInfo_ADM Lib "smcdrv.dll" (ByVal card_type As Integer, ByVal dev_name As String, ByRef dev_version As Integer, ByRef authorize As Integer, ByVal buf As String, ByRef status As Integer) As Short
    Public Declare Ansi Function SetRequired_FP Lib "smcdrv.dll" (ByVal card_type As Integer, ByVal option_ As Integer, ByVal share_data As Integer, ByRef err_code As Integer) As Short
    Public Declare Ansi Function Verify_PIN Lib "smcdrv.dll" (ByVal card_type As Integer, ByVal pin_no As Integer, ByVal share_data As Integer, ByRef remain_count As Integer, ByRef err_code As Integer) As Short

    Public m_card_type As Integer
    Public m_authorize As Integer
    Public m_share_data As Integer
    ' The form whose output box the helpers below write to.
    Public frmCurrent As frmReadData_OPER

    ' Starts a step's section in the output box.
    Public Sub OutPutLine1(ByVal text As String)
        If frmCurrent.txtOut.TextLength > 0 Then OutPutLine2("")
        OutPutLine2(text)
    End Sub

    Public Sub OutPutLine2(ByVal text As String)
        frmCurrent.txtOut.AppendText(text & vbCrLf)
    End Sub

    Public Sub error_text(ByVal title As String, ByVal rc As Short, ByVal err_code As Integer)
        OutPutLine2(title & " ERROR : rc=" & rc & ", err_code=" & err_code)
    End Sub

    Public Sub error_msg(ByVal title As String, ByVal rc As Short, ByVal status As Integer)
        MsgBox(title & " ERROR : rc=" & rc & ", status=" & status)
    End Sub

    Public Sub close_reader()
        Dim rc As Short
        Dim err_code As Integer
        OutPutLine1("<-CLOSE READER->")
        rc = Close_Device(err_code)
        If rc <> DRV_OK Then
            error_text("  Close_Reader", rc, err_code)
            Exit Sub
        End If
        OutPutLine2("..SUCCESS..")
    End Sub

    ' The card type code as text.
    Public Function cardType(ByVal card_type As Integer) As String
        Return CStr(card_type)
    End Function
End Module
