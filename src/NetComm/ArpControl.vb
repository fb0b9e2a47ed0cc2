' Clears dynamic entries from the local ARP cache by reading the whole table from the IP Helper
' API as raw bytes, decoding each row into MIB_IPNETROW by fixed offsets, and passing dynamic rows
' back for deletion. The first GetIpNetTable call sizes the buffer and the second fills it, so
' they must stay in that order.
Imports System.Runtime.InteropServices

Namespace NetComm
''' <summary>
''' Provides static methods for ARP table network manipulations.
''' </summary>
Friend Class ArpControl

    Const NOERROR As Integer = 0          'No error.
    ''' <summary>
    ''' Also sets the SizeConst of bPhysAddr, so the marshalled row is 24 bytes and matches the
    ''' offsets used in ClearARPTable.
    ''' </summary>
    Const MAXLEN_PHYSADDR As Integer = 8  'Max length of a network physical (MAC) address.

    ''' <summary>
    ''' ARP table entry structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MIB_IPNETROW

        Public dwIndex As Integer
        Public dwPhysAddrLen As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXLEN_PHYSADDR)> Public bPhysAddr() As Byte
        Public dwAddr As Integer
        Public dwType As Integer 'MIB_IPNET_TYPE

        Public Sub Initialize()
            ReDim bPhysAddr(MAXLEN_PHYSADDR - 1)
        End Sub

    End Structure


    'API Functions called from ClearARPTable.
    <DllImport("Iphlpapi.dll", SetLastError:=True)> _
    Private Shared Function DeleteIpNetEntry(ByRef pArpEntry As MIB_IPNETROW) As Integer
    End Function

    <DllImport("Iphlpapi.dll", SetLastError:=True)> _
    Private Shared Function GetIpNetTable(ByRef pIpNetTable As Byte, ByRef pdwSize As Integer, ByVal bOrder As Integer) As Integer
    End Function


    ''' <summary>
    ''' Removes all non-static entries in the ARP table.
    ''' </summary>
    Public Overloads Shared Sub ClearARPTable()

        Dim objMIBARPEntry As MIB_IPNETROW
        Dim bytARPTable() As Byte
        Dim intARPSize As Integer
        Dim intARPTableLen As Integer
        Dim intIndex As Integer

        objMIBARPEntry = New MIB_IPNETROW

        Try

            ' With intARPSize still 0, this call only writes the needed byte count into
            ' intARPSize. The last argument, 0, asks for the rows unsorted.
            GetIpNetTable(Nothing, intARPSize, NOERROR)

            If intARPSize <= 0 Then Exit Sub

            ReDim bytARPTable((intARPSize - 1))

            If GetIpNetTable(bytARPTable(0), intARPSize, NOERROR) = NOERROR Then

                ' The first four bytes hold the row count, and the rows follow in 24-byte strides.
                intARPTableLen = BitConverter.ToInt32(bytARPTable, 0)

                If intARPTableLen > 0 Then

                    For intIndex = 0 To (intARPTableLen - 1)

                        ' bPhysAddr must hold MAXLEN_PHYSADDR bytes before BlockCopy fills it.
                        objMIBARPEntry.Initialize()
                        ' Row i starts at 4 + 24*i. For i = 1 the fields are read at 28, 32, 36 (8
                        ' address bytes), 44 and 48.
                        objMIBARPEntry.dwIndex = BitConverter.ToInt32(bytARPTable, (4 + (24 * intIndex)))
                        objMIBARPEntry.dwPhysAddrLen = BitConverter.ToInt32(bytARPTable, (8 + (24 * intIndex)))
                        Buffer.BlockCopy(bytARPTable, (12 + (24 * intIndex)), objMIBARPEntry.bPhysAddr, 0, MAXLEN_PHYSADDR)
                        objMIBARPEntry.dwAddr = BitConverter.ToInt32(bytARPTable, (20 + (24 * intIndex)))
                        objMIBARPEntry.dwType = BitConverter.ToInt32(bytARPTable, (24 + (24 * intIndex)))

                        'Type 3 - Dynamic.
                        If objMIBARPEntry.dwType = 3 Then
                            ' The same structure is reused on each pass, and every field is
                            ' overwritten before this call.
                            DeleteIpNetEntry(objMIBARPEntry)
                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            ' Errors are traced and not rethrown.
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub


End Class
End Namespace
