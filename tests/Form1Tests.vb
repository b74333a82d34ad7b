Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives a shown Form1 as a user would: types into its boxes, clicks its buttons and reads what
''' it shows. The module outputs live in PACNET's stand-in for the life of the process.
''' </summary>
Public Class Form1Tests

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Find searches nested controls as well and takes the first match; a name with no match
        ' makes indexing the empty array throw IndexOutOfRangeException rather than return
        ' Nothing.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function ShowForm(ByVal slot87k As String, ByVal slot8k As String) As Form1
        Dim form As New Form1()
        ' The form is shown before its boxes are set, and DoEvents lets queued window messages run
        ' so the form has handled the new slot text before the test goes on.
        form.Show()
        ' cmbSlot names the 87k module's slot and cmbSlot2 the 8k module's; the tests below expect
        ' any slot outside 0 to 7 to fail.
        Find(Of ComboBox)(form, "cmbSlot").Text = slot87k
        Find(Of ComboBox)(form, "cmbSlot2").Text = slot8k
        Application.DoEvents()
        Return form
    End Function

    Private Shared Sub Type(ByVal form As Form, ByVal value87k As String, ByVal value8k As String)
        ' Values are typed as hex digits, as the read-back checks show, with "A5" read back as
        ' "A5".
        Find(Of TextBox)(form, "txtDOValue").Text = value87k
        Find(Of TextBox)(form, "txtDOValue2").Text = value8k
    End Sub

    Private Shared Sub Click(ByVal form As Form, ByVal button As String)
        Find(Of Button)(form, button).PerformClick()
        Application.DoEvents()
    End Sub

    Private Shared Function Shown(ByVal form As Form) As String()
        Return {Find(Of TextBox)(form, "txtDIValue").Text, Find(Of TextBox)(form, "txtDIValue2").Text}
    End Function

    ''' <summary>
    ''' Clicks the button and closes each message box it shows, returning their texts.
    ''' </summary>
    Private Shared Function ClickCollectingMessages(ByVal form As Form, ByVal button As String) As List(Of String)
        Dim messages As New List(Of String)
        ' This is the Windows Forms timer, so Tick runs on the UI thread even inside the modal
        ' loop of a message box, closing boxes that would otherwise block PerformClick; each box
        ' stays open up to about 200 ms.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                ' ToList copies the open forms first, because closing one changes
                ' Application.OpenForms during the loop.
                For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If open.GetType().Name = "MessageBoxForm" Then
                        ' Mono keeps the message in this field of its message box form.
                        messages.Add(CStr(open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(open)))
                        open.Close()
                    End If
                Next
            End Sub
        timer.Start()
        Click(form, button)
        ' Disposing the timer once the click returns stops further ticks from reaching later
        ' steps.
        timer.Dispose()
        Return messages
    End Function

    <Fact>
    Public Sub Start_OpensWindowWithBothPanelsAndUsageText()
        Using form = ShowForm("1", "2")
            Assert.Equal("8k_87k_dio", form.Text)
            Assert.Equal("87k module", Find(Of Label)(form, "Label1").Text)
            Assert.Equal("8k module", Find(Of Label)(form, "Label2").Text)
            Assert.Contains("Read DI", Find(Of TextBox)(form, "textBox2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub WriteDO_ThenReadDI_ShowsEachModulesOutputsInHex()
        Using form = ShowForm("1", "2")
            Type(form, "A5", "3C")
            Click(form, "btnWrite")
            Click(form, "btnRead")
            ' Each slot's outputs are wired back to its inputs, so a read shows what was just
            ' written.
            Assert.Equal({"A5", "3C"}, Shown(form))

            ' Hex without leading zeros.
            Type(form, "05", "0")
            Click(form, "btnWrite")
            Click(form, "btnRead")
            ' "05" comes back as "5", and "0" stays "0".
            Assert.Equal({"5", "0"}, Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub Clear_TurnsBothModulesOutputsOff()
        ' Each test uses its own slots because PACNET keeps outputs in shared state for the whole
        ' process, so a reused slot could carry values over from another test.
        Using form = ShowForm("3", "4")
            Type(form, "FF", "81")
            Click(form, "btnWrite")
            Click(form, "btnClear")
            Click(form, "btnRead")
            Assert.Equal({"0", "0"}, Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub MultiFunctionButtons_WriteClearAndRead()
        Using form = ShowForm("5", "6")
            Type(form, "5A", "C3")
            Click(form, "btnWriteMF")
            Click(form, "btnReadMF")
            Assert.Equal({"5A", "C3"}, Shown(form))

            Click(form, "btnClearMF")
            Click(form, "btnReadMF")
            Assert.Equal({"0", "0"}, Shown(form))
        End Using
    End Sub

    <Fact>
    Public Sub FailedCall_ShowsErrorNameAndHexCode_AndThe8kModuleStillRuns()
        ' Slot 9 fails for the 87k module with SlotOutOfRange (0x1000), while slot 7 for the 8k
        ' module is valid.
        Using form = ShowForm("9", "7")
            Type(form, "A5", "7E")
            Dim expected = "SlotOutOfRange" & vbLf & "Error Code: 0x1000"

            Assert.Equal({expected}, ClickCollectingMessages(form, "btnWrite"))
            Assert.Equal({expected}, ClickCollectingMessages(form, "btnRead"))
            ' The 8k module's write and read still went through after the 87k call failed.
            Assert.Equal("7E", Shown(form)(1))

            ' With both slots out of range, each clear fails and shows its own box, so two
            ' messages are expected.
            Find(Of ComboBox)(form, "cmbSlot2").Text = "8"
            Assert.Equal({expected, expected}, ClickCollectingMessages(form, "btnClearMF"))

            ' A failed 8k read is reported and doesn't show the 87k module's inputs as its own.
            Find(Of ComboBox)(form, "cmbSlot").Text = "0"
            Assert.Equal({expected}, ClickCollectingMessages(form, "btnWrite"))
            For Each button In {"btnRead", "btnReadMF"}
                ' The 8k box is emptied first, so the "0" it later shows must come from the failed
                ' read, not be the 87k module's A5 in slot 0.
                Find(Of TextBox)(form, "txtDIValue2").Text = ""
                Assert.Equal({expected}, ClickCollectingMessages(form, button))
                Assert.Equal({"A5", "0"}, Shown(form))
            Next
        End Using
    End Sub

End Class
