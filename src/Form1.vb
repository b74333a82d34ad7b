' Windows Forms code that writes digital outputs to, and reads digital inputs from, two I/O
' modules through the PACNET library. Each button handler first serves the module chosen by
' cmbSlot and the txtDO/txtDI boxes, then the module chosen by cmbSlot2 and the boxes ending in 2.
' For the first module, each handler opens a UART handle with an empty name, makes one PAC_IO call
' and closes the handle again. The second module's call is passed a handle of 0 with no Open or
' Close. Errors are reported separately for each module, so a failure on the first still lets the
' second call run.
Imports System
Imports System.Windows.Forms
Imports PACNET

Public Class Form1

    ''' <summary>
    ''' Writes the hex value from txtDOValue to the first module and the one from txtDOValue2 to the
    ''' second; text such as "FF" is parsed to 255 before it is passed on.
    ''' </summary>
    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        Dim slot As Integer
        Dim channel As Integer
        Dim value As UInt32
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Write DO (87k module) ==========
        slot = cmbSlot.Text
        ' Like the slot above, the channel text is converted implicitly to Integer, so blank or
        ' non-numeric text throws and the handler stops before any module call.
        channel = txtDOChannel.Text
        ' Parsed in base 16: "1A" gives 26, invalid digits throw a FormatException and anything
        ' above FFFFFFFF throws an OverflowException.
        value = Convert.ToUInt32(txtDOValue.Text, 16)

        ' The handle lives only for this one call and is closed right after it, so no port stays
        ' open between clicks.
        hid = PACNET.UART.Open("")
        fSuccess = PACNET.PAC_IO.WriteDO(hid, slot, channel, value)
        PACNET.UART.Close(hid)

        If fSuccess = False Then
            Dim dwError As UInt32

            ' GetLastError is read only after a reported failure; the ErrCode cast shows the enum
            ' name when the code is defined, otherwise its decimal number, followed by the hex
            ' form, so 26 appears as "0x1A".
            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        slot = cmbSlot2.Text
        channel = txtDOChannel2.Text
        value = Convert.ToUInt32(txtDOValue2.Text, 16)

        ' The second module gets a handle of 0 instead of an opened UART handle, and it is written
        ' even when the first write failed.
        fSuccess = PACNET.PAC_IO.WriteDO(0, slot, channel, value)

        If fSuccess = False Then

            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

    End Sub

    ''' <summary>
    ''' Drives the chosen channel of both modules to 0 by the same path as btnWrite; the value boxes
    ''' are not read, so their text need not parse.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Dim slot As Integer
        Dim channel As Integer
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Write DO (87k module) ==========
        slot = cmbSlot.Text
        channel = txtDOChannel.Text
        hid = PACNET.UART.Open("")
        fSuccess = PACNET.PAC_IO.WriteDO(hid, slot, channel, 0)
        PACNET.UART.Close(hid)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        slot = cmbSlot2.Text
        channel = txtDOChannel2.Text
        fSuccess = PACNET.PAC_IO.WriteDO(0, slot, channel, 0)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

    End Sub

    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click
        Dim slot As Integer
        Dim doChannel As Integer
        Dim diChannel As Integer
        Dim value As UInt32
        Dim flag As UInt32
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Read DIO (87k module) ==========
        slot = cmbSlot.Text
        doChannel = txtDOChannel.Text
        diChannel = txtDIChannel.Text
        hid = PACNET.UART.Open("")
        ' value and flag are passed by reference to be filled by ReadDIO; note that diChannel
        ' precedes doChannel in the argument list, the reverse of the order the boxes are read.
        fSuccess = PACNET.PAC_IO.ReadDIO(hid, slot, diChannel, doChannel, value, flag)
        PACNET.UART.Close(hid)


        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        ' value is shown even after a failed read, in hex with no leading zeros, so 5 shows as "5"
        ' and 15 as "F".
        txtDIValue.Text = value.ToString("X")

        '========== Read DIO (8k module) ==========
        slot = cmbSlot2.Text
        doChannel = txtDOChannel2.Text
        diChannel = txtDIChannel2.Text
        ' Reset so that, if the second read leaves value unchanged, the first module's reading
        ' does not appear in txtDIValue2.
        value = 0
        fSuccess = PACNET.PAC_IO.ReadDIO(0, slot, diChannel, doChannel, value, flag)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        txtDIValue2.Text = value.ToString("X")

    End Sub


    ''' <summary>
    ''' Same steps as btnWrite, except that the first module is written with WriteDO_MF while the
    ''' second still uses plain WriteDO.
    ''' </summary>
    Private Sub btnWriteMF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteMF.Click

        Dim slot As Integer
        Dim channel As Integer
        Dim value As UInt32
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Write DO (87k module) ==========
        slot = cmbSlot.Text
        channel = txtDOChannel.Text
        value = Convert.ToUInt32(txtDOValue.Text, 16)

        hid = PACNET.UART.Open("")
        fSuccess = PACNET.PAC_IO.WriteDO_MF(hid, slot, channel, value)
        PACNET.UART.Close(hid)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        slot = cmbSlot2.Text
        channel = txtDOChannel2.Text
        value = Convert.ToUInt32(txtDOValue2.Text, 16)

        fSuccess = PACNET.PAC_IO.WriteDO(0, slot, channel, value)

        If fSuccess = False Then

            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If
    End Sub

    ''' <summary>
    ''' Multi-function clear, writing 0 to the same modules in the same way as btnWriteMF.
    ''' </summary>
    Private Sub btnClearMF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearMF.Click

        Dim slot As Integer
        Dim channel As Integer
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Write DO (87k module) ==========
        slot = cmbSlot.Text
        channel = txtDOChannel.Text
        hid = PACNET.UART.Open("")
        ' Writes 0 through WriteDO_MF on the first module, mirroring the write path of btnWriteMF.
        fSuccess = PACNET.PAC_IO.WriteDO_MF(hid, slot, channel, 0)
        PACNET.UART.Close(hid)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        slot = cmbSlot2.Text
        channel = txtDOChannel2.Text
        fSuccess = PACNET.PAC_IO.WriteDO(0, slot, channel, 0)

        If fSuccess = False Then

            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors btnRead, but reads the first module with ReadDIO_MF; the second module still uses
    ''' plain ReadDIO, and each result goes to its own box.
    ''' </summary>
    Private Sub btnReadMF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadMF.Click

        Dim slot As Integer
        Dim doChannel As Integer
        Dim diChannel As Integer
        Dim value As UInt32
        Dim flag As UInt32
        Dim hid As IntPtr
        Dim fSuccess As Boolean

        '========== Read DIO (87k module) ==========
        slot = cmbSlot.Text
        doChannel = txtDOChannel.Text
        diChannel = txtDIChannel.Text
        hid = PACNET.UART.Open("")
        fSuccess = PACNET.PAC_IO.ReadDIO_MF(hid, slot, diChannel, doChannel, value, flag)
        PACNET.UART.Close(hid)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString + _
                            Constants.vbLf + "Error Code: 0x" + dwError.ToString("X"))
        End If


        txtDIValue.Text = value.ToString("X")

        '========== Read DIO (8k module) ==========
        slot = cmbSlot2.Text
        doChannel = txtDOChannel2.Text
        diChannel = txtDIChannel2.Text

        ' As in btnRead, cleared so a read that leaves value untouched shows 0 rather than the
        ' first module's bits.
        value = 0
        fSuccess = PACNET.PAC_IO.ReadDIO(0, slot, diChannel, doChannel, value, flag)

        If fSuccess = False Then
            Dim dwError As UInt32

            dwError = PACNET.ErrHandling.GetLastError()
            MessageBox.Show(CType(dwError, PACNET.ErrCode).ToString & _
                        Constants.vbLf & "Error Code: 0x" + dwError.ToString("X"))
        End If

        ' Written whether or not the read succeeded, so after a failure the message box and a
        ' possibly stale or zero value appear together.
        txtDIValue2.Text = value.ToString("X")
    End Sub

    ''' <summary>
    ''' Runs the message loop on the project's default Form1 instance and returns only once that
    ''' form is closed.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

End Class
