' A form that drives a smart-card reader driver through a fixed sequence: list readers, open one,
' select an applet, then read data regions by block id, offset and size. Driver routines fill
' preallocated space-padded strings, so each buffer is sized before the call and trimmed
' afterwards. The forms's handlers share reader_name (set by listing, used by opening),
' m_card_type (filled by Open_Reader, passed to later calls) and the form-level rc and err_code.
' Buttons are enabled step by step so that each step follows the one before it. Button2 runs the
' whole chain in one click and writes the fields it reads to a text file.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class frmReadData_OPER
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Text writer used only by Button2_Click. It is opened and closed twice within that one
    ''' handler.
    ''' </summary>
    Dim file As System.IO.StreamWriter

    ''' <summary>
    ''' Form-level result code and driver error code reused by most handlers. Handlers that declare
    ''' their own rc, status or err_code use those locals instead.
    ''' </summary>
    Dim rc As Short
    Dim err_code, status As Integer
    Dim tbuf As String

    ''' <summary>
    ''' Queries the driver for device information and the authorize mode. m_authorize 0 maps to the
    ''' FP label, 1 maps to the PIN label, and any other value leaves card_serial unset.
    ''' </summary>
    Private Sub cmdGetAuthorize_Click()
        Dim dev_name As String
        Dim card_serial As String
        Dim buf As String
        Dim rc As Short
        Dim status, dev_version As Integer
        ' The driver writes into these strings in place, so they must already be 8 and 15
        ' characters wide.
        dev_name = Space(8)
        buf = Space(15)
        rc = GetInfo_ADM(m_card_type, dev_name, dev_version, m_authorize, buf, status)
        If rc <> DRV_OK Then
            error_msg("GetStatusADM", rc, status)
            Exit Sub
        End If

        If m_authorize = 0 Then
            card_serial = "  FP"
        ElseIf m_authorize = 1 Then
            card_serial = "  PIN"
        End If
        MsgBox("GetAuthorize ...OK")
    End Sub

    Private reader_name As String
    ''' <summary>
    ''' Parses the reader list into reader_name. When there are several readers, reader_name ends as
    ''' the last one listed, and that is the reader cmdOpenReader opens.
    ''' </summary>
    Private Sub cmdListReader_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdListReader.Click
        Dim len_ As Integer
        Dim obj_len As Object
        Dim i As Short
        Dim reader_ As String
        Dim reader_len As Short

        OutPutLine1("<-LIST READER->")
        ' 1000-character buffer for the driver to fill. The unused tail stays spaces and is
        ' trimmed away when measuring the length.
        reader_ = Space(1000)
        rc = List_Reader(reader_, err_code)
        If rc <> DRV_OK Then
            error_text("List_Reader", rc, err_code)
            Exit Sub
        End If
        len_ = Len(Trim(reader_))
        obj_len = 1
        i = 0
        reader_name = Space(100)
        ' Each entry is a 2-digit length followed by that many characters. For example, with
        ' "08ReaderAB", obj_len=1 gives reader_len=8 and name "ReaderAB", and the next entry
        ' starts at 1+2+8=11. The loop stops once obj_len reaches the trimmed length. CShort fails
        ' if the two characters are not numeric.
        Do While obj_len < len_
            reader_len = CShort(Mid(reader_, obj_len, 2))
            reader_name = Mid(reader_, obj_len + 2, reader_len)
            i = i + 1
            OutPutLine2("  " & Trim(Str(i)) & ":[" & Trim(reader_name) & "]")
            obj_len = obj_len + reader_len + 2
        Loop
        OutPutLine2("..SUCCESS..")
        cmdOpenReader.Enabled = True
    End Sub
    ''' <summary>
    ''' Selects the applet with the AID below and fetches card information into 20-character
    ''' buffers. The results stay local, and failures are reported under the Open_Reader label.
    ''' </summary>
    Sub GetCard_CID()
        Dim raw_data As String
        Dim version, doSerial, cardServiceVersion, appID As String
        version = Space(20)
        raw_data = Space(20)
        appID = Space(20)
        doSerial = Space(20)
        cardServiceVersion = Space(20)

        rc = Select_Applet(Trim("A000000084060002"), err_code)
        If rc <> DRV_OK Then
            error_text("Open_Reader", rc, err_code)
            Exit Sub
        End If
        rc = GetCardInfo(version, raw_data, appID, doSerial, cardServiceVersion, status)

        If rc <> DRV_OK Then
            error_text("Open_Reader", rc, status)
            Exit Sub
        Else

        End If

        Exit Sub
    End Sub

    Private Sub cmdOpenReader_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOpenReader.Click
        OutPutLine1("<-OPEN READER->")
        OutPutLine2("  Reader name = " & reader_name)

        ' The driver reports the card type through m_card_type, and every later driver call on
        ' this form passes it back.
        rc = Open_Reader(reader_name, m_card_type, err_code)
        If rc <> DRV_OK Then
            error_text("Open_Reader", rc, err_code)
            Exit Sub
        End If
        MsgBox("บัตรรุ่น >" & m_card_type)
        OutPutLine2("  CARD TYPE = " & cardType(m_card_type))

        OutPutLine2("..SUCCESS..")
        ' GetCard_CID selects its own applet, so cmdSelectApplet has to run after this before any
        ' Read_Data call.
        GetCard_CID()
        cmdSelectApplet.Enabled = True
    End Sub
    ''' <summary>
    ''' Builds m_share_data as a bit mask: 32768 sets bit 15, 16384 sets bit 14 and 1 sets bit 0.
    ''' With all three conditions true the mask is 32768+16384+1=49153.
    ''' </summary>
    Private Sub cmdSelectADM_Click()
        m_share_data = 0
        Dim chbRequiredFP1, cbRequiredPIN As Object
        If cbRequiredPIN = CheckState.Checked Then m_share_data = m_share_data + 32768
        If chbRequiredFP1 = CheckState.Checked Then m_share_data = m_share_data + 16384
        If chbRequiredFP1 = CheckState.Checked Then m_share_data = m_share_data + 1

        OutPutLine1("SHARE DATA = " & m_share_data)

        OutPutLine1("<-SELECT APPLET : ADM ->")
        rc = Select_Applet("A000000084060002", err_code)
        If rc <> DRV_OK Then
            error_text("  Select_Applet", rc, err_code)
            ' Failure here closes the reader, so the user must list and open it again.
            close_reader()
            Exit Sub
        End If
        OutPutLine2("..SUCCESS..")
    End Sub

    Private Sub cmdSelectHTH_Click()
        Dim rc As Short
        Dim status As Integer
        rc = Select_Applet("A000000054480083", status)
        If rc <> DRV_OK Then
            error_msg("Select_Applet HTH", rc, status)
            Exit Sub
        End If
        MsgBox("Select_Applet HTH ...OK")
    End Sub
    ''' <summary>
    ''' Maps the three options to option_ 0, 1 or 2, builds the share-data mask from bits 15 and 14,
    ''' and passes both to SetRequired_FP.
    ''' </summary>
    Private Sub cmdSetReqFP_Click()
        Dim rc As Short
        Dim err_code As Integer
        Dim option_ As Integer
        Dim Option1, Option2, Option3 As Object
        Dim chbRequiredFP1, chbRequiredFP2 As Object

        OutPutLine1("<-SET REQUIRED FP->")
        OutPutLine2("OPTION=" & option_)
        If Option1 = True Then
            option_ = 0
        ElseIf Option2 = True Then
            option_ = 1
        ElseIf Option3 = True Then
            option_ = 2
        End If
        m_share_data = 0
        '//-----Set Share data-----
        If chbRequiredFP1 = CheckState.Checked Then m_share_data = m_share_data + 32768
        If chbRequiredFP2 = CheckState.Checked Then m_share_data = m_share_data + 16384
        rc = SetRequired_FP(m_card_type, option_, m_share_data, err_code)
        If rc <> DRV_OK Then
            error_text("  SetRequired_FP", rc, err_code)
            Exit Sub
        End If
        OutPutLine2("..SUCCESS..")
    End Sub

    ''' <summary>
    ''' Verifies PIN 1 with the current m_share_data. Error code 1001 is treated as a wrong PIN: the
    ''' remaining tries are shown and the reader stays open. Any other error closes the reader.
    ''' </summary>
    Private Sub cmdVerifyPIN1_Click()
        Dim remain_count As Integer

        OutPutLine1("<-VERIFY PIN 1->")
        rc = Verify_PIN(m_card_type, 0, m_share_data, remain_count, err_code)
        If rc <> DRV_OK Then
            If err_code = 1001 Then
                MsgBox("PIN incorrect : try remain=" & remain_count)
                error_text("  PIN incorrect : try remain=" & remain_count, rc, err_code)
            Else
                error_text("  Verify_PIN", rc, err_code)
                close_reader()
                Exit Sub
            End If
        Else
            MsgBox("PIN correct")
            OutPutLine2("..SUCCESS..")
        End If
    End Sub

    ''' <summary>
    ''' End stops the process at once, without raising the forms' closing events.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    ''' <summary>
    ''' Only the MOI option assigns an AID and label. On success, reading, the image form and the
    ''' address form become available.
    ''' </summary>
    Private Sub cmdSelectApplet_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelectApplet.Click
        Dim buf, aid As String
        OutPutLine1("<-SELECT APPLET->")
        buf = Space(100)
        aid = Space(40)

        If selMOI.Checked Then
            aid = "A000000054480001"
            buf = "MOI"
        Else
        End If

        OutPutLine2("  APPLET = " & Trim(buf))
        rc = Select_Applet(Trim(aid), err_code)
        If rc <> DRV_OK Then
            error_text("  Select_Applet", rc, err_code)
            Exit Sub
        End If

        OutPutLine2("..SUCCESS..")
        cmdRead.Enabled = True
        Command1.Enabled = True
        Button1.Enabled = True

    End Sub

    Private Sub cmdVerifyPIN2_Click()
        Dim frmVerifyPin As Object

        frmVerifyPin.Show()
    End Sub

    Private Sub cmdMenu_Click()
        Dim frmMenu As Object
        Me.Close()

        frmMenu.Show()
    End Sub


    ''' <summary>
    ''' Reads one region chosen by the user. IsNumeric accepts decimals, which CInt then rounds to
    ''' even: "2.5" becomes 2 and "1.5" becomes 2.
    ''' </summary>
    Private Sub cmdRead_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRead.Click
        Dim offset As Integer
        Dim tag_no As Integer
        Dim data_size As Integer
        Dim raw_data As String

        OutPutLine1("<-READ DATA->")

        If Not IsNumeric(Trim(txtBlockID.Text)) Then
            MsgBox("Input block id")
            Exit Sub
        End If
        If Not IsNumeric(Trim(txtOffset.Text)) Then
            MsgBox("Input offset")
            Exit Sub
        End If
        If Not IsNumeric(Trim(txtDataSize.Text)) Then
            MsgBox("Input data size")
            Exit Sub
        End If
        tag_no = CInt(Trim(txtBlockID.Text))
        offset = CInt(Trim(txtOffset.Text))
        data_size = CInt(Trim(txtDataSize.Text))

        ' Trim on an Integer converts it to text, so the numbers appear without padding.
        OutPutLine2("  block id=" & Trim(tag_no) & ", offset=" & Trim(offset) & ", size" & Trim(data_size))
        ' Spare capacity beyond data_size. The result is trimmed before display.
        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        ' Trimming removes the padding spaces the driver left in the buffer.
        txtData1.Text = Trim(raw_data)
        Call OutPutLine2("..SUCCESS..")
        cmdOpenReader.Enabled = True
    End Sub

    ''' <summary>
    ''' Disabling cmdOpenReader means the reader list must be fetched again before reopening.
    ''' </summary>
    Private Sub cmdCloseReader_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCloseReader.Click
        close_reader()
        cmdOpenReader.Enabled = False
        cmdSelectApplet.Enabled = False
        cmdRead.Enabled = False
        Command1.Enabled = False
        Button1.Enabled = False
    End Sub
    ''' <summary>
    ''' Hides this form rather than closing it, so its state is kept while frmGetImages is shown.
    ''' </summary>
    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        Me.Hide()
        frmGetImages.Show()
    End Sub
    Private Sub frmReadData_OPER_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' Re-registers this form as frmCurrent whenever it regains focus, in addition to the
        ' registration done at load.
        frmCurrent = Me
    End Sub

    Private Sub frmReadData_OPER_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        frmCurrent = Me
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim f As New AddressNow
        ' The address form is shown only if setData reports success; otherwise it is never
        ' displayed.
        If (f.setData() = True) Then
            f.Show()

        End If


    End Sub

    ''' <summary>
    ''' Runs list, open, select and five fixed reads in one handler, then writes the values to a
    ''' file. Any failed driver call exits before the file is touched.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim sName, sSex, idCard, nthIDCard As String
        Dim card_service_version As String


        Dim offset As Integer
        Dim tag_no As Integer
        Dim data_size As Integer

        Dim raw_data As String

        Dim i As Short
        Dim len_ As Integer
        Dim obj_len As Object
        Dim reader_ As String
        Dim reader_len As Short

        OutPutLine1("<-LIST READER->")

        reader_ = Space(1000)
        rc = List_Reader(reader_, err_code)
        If rc <> DRV_OK Then
            error_text("List_Reader", rc, err_code)
            Exit Sub
        End If
        ' Same length-prefixed parsing as cmdListReader_Click, leaving the last listed reader in
        ' reader_name.
        len_ = Len(Trim(reader_))
        obj_len = 1

        i = 0
        reader_name = Space(100)
        Do While obj_len < len_
            reader_len = CShort(Mid(reader_, obj_len, 2))
            reader_name = Mid(reader_, obj_len + 2, reader_len)
            i = i + 1
            OutPutLine2("  " & Trim(Str(i)) & ":[" & Trim(reader_name) & "]")
            obj_len = obj_len + reader_len + 2
        Loop
        OutPutLine2("..SUCCESS..")
        cmdOpenReader.Enabled = True


        OutPutLine1("<-OPEN READER->")
        OutPutLine2("  Reader name = " & reader_name)

        rc = Open_Reader(reader_name, m_card_type, err_code)
        If rc <> DRV_OK Then
            error_text("Open_Reader", rc, err_code)
            Exit Sub
        End If
        OutPutLine2("  CARD TYPE = " & cardType(m_card_type))

        OutPutLine2("..SUCCESS..")
        ' Selects a different applet, which is why the data applet is selected again right after.
        GetCard_CID()
        cmdSelectApplet.Enabled = True


        OutPutLine1("<-SELECT APPLET->")
        Dim buf, aid As String
        buf = Space(100)
        aid = Space(40)
        If selMOI.Checked Then
            aid = "A000000054480001"
            buf = "MOI"
        Else
        End If

        OutPutLine2("  APPLET = " & Trim(buf))
        rc = Select_Applet(Trim(aid), err_code)
        If rc <> DRV_OK Then
            error_text("  Select_Applet", rc, err_code)
            Exit Sub
        End If

        OutPutLine2("..SUCCESS..")
        cmdRead.Enabled = True
        Command1.Enabled = True
        Button1.Enabled = True
        '-----------------------------
        '---------CID --------------
        tag_no = 0
        ' All fixed reads use block 0. The first four regions are contiguous: 4+13=17, and
        ' 217+8=225. The gap from 117 to 217 is not read.
        offset = 4
        data_size = 13

        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        Call OutPutLine2("หมายเลขบัตรประชาชน " & Trim(raw_data))
        idCard = Trim(raw_data)
        cmdOpenReader.Enabled = True


        '------------- fname lname-------------
        tag_no = 0
        ' A 100-character region is read here, and surrounding spaces are trimmed before storing
        ' it.
        offset = 17
        data_size = 100

        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        Call OutPutLine2(Trim(raw_data))
        nthIDCard = Trim(raw_data)
        cmdOpenReader.Enabled = True
        '-----------end fname lname--------------

        '----------------------------------
        '-------------card service version-------------
        tag_no = 0
        offset = 217
        data_size = 8

        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        Call OutPutLine2(Trim(raw_data))
        card_service_version = Trim(raw_data)
        cmdOpenReader.Enabled = True
        '---------------end card service version-----------------
        '------------------sex--------------------------------------
        tag_no = 0
        ' A single character is read. A trimmed "1" selects the first label; anything else,
        ' including a blank result, selects the second label.
        offset = 225
        data_size = 1

        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        If (Trim(raw_data) = "1") Then

            Call OutPutLine2("ชาย")
            sSex = "ชาย"
        Else
            Call OutPutLine2("หญิง")
            sSex = "หญิง"
        End If


        cmdOpenReader.Enabled = True

        '---------------------end sex-----------------------------

        '------------------stucture id------------------------------
        tag_no = 0
        ' A 160-character region far past the others is read, and it is stored in sName.
        offset = 5497
        data_size = 160


        raw_data = Space(data_size + 16)
        rc = Read_Data(m_card_type, tag_no, offset, data_size, raw_data, err_code)
        If rc <> DRV_OK Then
            error_text("  Read_Data()", rc, err_code)
            Exit Sub
        End If
        Call OutPutLine2(Trim(raw_data))
        sName = Trim(raw_data)
        cmdOpenReader.Enabled = True

        '-----end stucture id--------------------------------------

        '--------------write to file-----------------------------
        file = My.Computer.FileSystem.OpenTextFileWriter("c:/smartcard/test.txt", True)

        ' The writer appends, so this record lands after any earlier content in the file.
        file.WriteLine(idCard & System.Environment.NewLine & nthIDCard & System.Environment.NewLine & card_service_version & System.Environment.NewLine & sSex & System.Environment.NewLine & sName)
        file.Close()

        '------------------------------------------------------------------------------
        '----- delete content
        My.Computer.FileSystem.DeleteFile("c:/smartcard/test.txt")


        '---------------end write-------------------------------
        '--------------------write and append to file-----------
        file = My.Computer.FileSystem.OpenTextFileWriter("c:/smartcard/test.txt", True)
        ' Writes the same five lines again: id, the offset-17 text, the service version, the label
        ' and the offset-5497 text.
        file.WriteLine(idCard & System.Environment.NewLine & nthIDCard & System.Environment.NewLine & card_service_version & System.Environment.NewLine & sSex & System.Environment.NewLine & sName)
        file.Close()
        MsgBox("อ่านบัตรเสร็จเรียบร้อยแล้ว")
        '------------ end write and append file-------------------
    End Sub

End Class
