' Stand-in for the controller maker's PACNET device library, which can't be had here. It holds
' only the members Form1 calls, and stands in for the I/O modules in slots 0 to 7, each with its
' outputs wired back to its inputs. Handle 0 reaches a slot directly (the 8k module), a handle
' from UART.Open reaches it through that port (the 87k module). State lasts for the process.
Namespace PACNET

    ''' <summary>
    ''' Codes left by a failed call, read back through ErrHandling.GetLastError.
    ''' </summary>
    Public Enum ErrCode As UInt32
        NoError = 0
        SlotOutOfRange = &H1000
        PortNotOpen = &H1001
    End Enum

    Public Class ErrHandling

        Friend Shared LastError As UInt32 = ErrCode.NoError

        Public Shared Function GetLastError() As UInt32
            Return LastError
        End Function

    End Class

    Public Class UART

        Private Shared ReadOnly openPorts As New HashSet(Of IntPtr)
        Private Shared nextHandle As Integer = 1

        ''' <summary>
        ''' Opens the port and returns a new non-zero handle for it.
        ''' </summary>
        Public Shared Function Open(ByVal connectionString As String) As IntPtr
            Dim hid As New IntPtr(nextHandle)
            nextHandle += 1
            openPorts.Add(hid)
            Return hid
        End Function

        Public Shared Sub Close(ByVal hPort As IntPtr)
            openPorts.Remove(hPort)
        End Sub

        Friend Shared Function IsOpen(ByVal hPort As IntPtr) As Boolean
            Return openPorts.Contains(hPort)
        End Function

    End Class

    Public Class PAC_IO

        Private Shared ReadOnly outputs(7) As UInt32

        ''' <summary>
        ''' Sets the slot's outputs to the value's bits below the DO channel count.
        ''' </summary>
        Public Shared Function WriteDO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal iDO_TotalCh As Integer, ByVal lDO_Value As UInt32) As Boolean
            If Not Reach(hPort, slot) Then Return False
            outputs(slot) = lDO_Value And Mask(iDO_TotalCh)
            Return True
        End Function

        Public Shared Function WriteDO_MF(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal iDO_TotalCh As Integer, ByVal lDO_Value As UInt32) As Boolean
            Return WriteDO(hPort, slot, iDO_TotalCh, lDO_Value)
        End Function

        ''' <summary>
        ''' Gives the slot's outputs, as wired back to its inputs, limited to the DI channel count,
        ''' and the outputs themselves.
        ''' </summary>
        Public Shared Function ReadDIO(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal iDI_TotalCh As Integer, ByVal iDO_TotalCh As Integer, ByRef lDI_Value As UInt32, ByRef lDO_Value As UInt32) As Boolean
            If Not Reach(hPort, slot) Then Return False
            lDI_Value = outputs(slot) And Mask(iDI_TotalCh)
            lDO_Value = outputs(slot)
            Return True
        End Function

        Public Shared Function ReadDIO_MF(ByVal hPort As IntPtr, ByVal slot As Integer, ByVal iDI_TotalCh As Integer, ByVal iDO_TotalCh As Integer, ByRef lDI_Value As UInt32, ByRef lDO_Value As UInt32) As Boolean
            Return ReadDIO(hPort, slot, iDI_TotalCh, iDO_TotalCh, lDI_Value, lDO_Value)
        End Function

        Private Shared Function Reach(ByVal hPort As IntPtr, ByVal slot As Integer) As Boolean
            If hPort <> IntPtr.Zero AndAlso Not UART.IsOpen(hPort) Then
                ErrHandling.LastError = ErrCode.PortNotOpen
                Return False
            End If
            If slot < 0 OrElse slot > 7 Then
                ErrHandling.LastError = ErrCode.SlotOutOfRange
                Return False
            End If
            Return True
        End Function

        Private Shared Function Mask(ByVal channels As Integer) As UInt32
            If channels >= 32 Then Return UInt32.MaxValue
            If channels <= 0 Then Return 0
            Return CUInt((1UL << channels) - 1UL)
        End Function

    End Class

End Namespace
