' STAND-IN: not the FSUIPC client library. Only the members Terrain Sculptor calls, working on the
' in-memory sim of Sim.vb. Open connects (the sim is always running); Process first applies every
' Offset value written since the last Process, then refreshes every declared Offset from the sim.
' Offsets: &H560 lat, &H568 lon, &H570 alt (Long), &H580 heading (Integer), &H20 ground elevation
' (Integer, metres*256), &H262/&H264 pause (Short), &H3308 version (Short); any other offset keeps
' the value last written to it.

Namespace FSUIPC

    Public Enum FSUIPCError
        FSUIPC_ERR_OK = 0
        FSUIPC_ERR_NOTOPEN = 2
        FSUIPC_ERR_NOFS = 3
        FSUIPC_ERR_SENDMSG = 7
    End Enum

    Public Class FSUIPCException
        Inherits Exception

        Public ReadOnly FSUIPCErrorCode As FSUIPCError

        Public Sub New(code As FSUIPCError, sMessage As String)
            MyBase.New(sMessage)
            FSUIPCErrorCode = code
        End Sub
    End Class

    Public Class FSUIPCConnection

        Private Shared bOpen As Boolean
        Friend Shared ReadOnly listOffsets As New List(Of IOffset)
        Private Shared ReadOnly dictOther As New Dictionary(Of Integer, Long)

        Private Const LAT2DEG As Double = 90.0 / (10001750.0 * 65536.0 * 65536.0)
        Private Const LON2DEG As Double = 360.0 / (65536.0 * 65536.0 * 65536.0 * 65536.0)
        Private Const ALT2M As Double = 1.0 / (65536.0 * 65536.0)
        Private Const HDG2DEG As Double = 360.0 / (65536.0 * 65536.0)

        ''' <summary>
        ''' Open here takes no arguments and succeeds every time, even on a connection that is
        ''' already open; the real FSUIPC client throws an FSUIPCException with FSUIPC_ERR_OPEN when
        ''' Open is called on an open connection.
        ''' </summary>
        Public Shared Sub Open()
            bOpen = True
        End Sub

        Public Shared Sub Close()
            bOpen = False
        End Sub

        Public Shared Sub Process()
            If Not bOpen Then Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_NOTOPEN, "FSUIPC connection is not open")
            For Each o In listOffsets.ToArray
                If o.Written Then Write(o.Address, o.Raw) : o.Written = False
            Next
            For Each o In listOffsets.ToArray
                o.Raw = Read(o.Address)
            Next
        End Sub

        Private Shared Sub Write(iAddress As Integer, nRaw As Long)
            Select Case iAddress
                Case &H560 : SimStandIn.Sim.Lat = nRaw * LAT2DEG
                Case &H568 : SimStandIn.Sim.Lon = nRaw * LON2DEG
                Case &H570 : SimStandIn.Sim.Alt_M = nRaw * ALT2M
                Case &H580 : SimStandIn.Sim.Hdg = (nRaw And &HFFFFFFFFL) * HDG2DEG
                Case &H262 : SimStandIn.Sim.Paused = nRaw <> 0
                Case Else : dictOther(iAddress) = nRaw
            End Select
        End Sub

        Private Shared Function Read(iAddress As Integer) As Long
            Select Case iAddress
                Case &H560 : Return CLng(SimStandIn.Sim.Lat / LAT2DEG)
                Case &H568 : Return CLng(SimStandIn.Sim.Lon / LON2DEG)
                Case &H570 : Return CLng(SimStandIn.Sim.Alt_M / ALT2M)
                Case &H580 : Return CLng(SimStandIn.Sim.Hdg / HDG2DEG) And &HFFFFFFFFL
                Case &H20 : Return CLng(SimStandIn.Sim.GroundElev_M * 256)
                Case &H262, &H264 : Return If(SimStandIn.Sim.Paused, 1, 0)
                Case &H3308 : Return SimStandIn.Sim.Version
            End Select
            Dim n As Long
            dictOther.TryGetValue(iAddress, n)
            Return n
        End Function
    End Class

    Friend Interface IOffset
        ReadOnly Property Address As Integer
        Property Raw As Long
        Property Written As Boolean
    End Interface

    Public Class Offset(Of T)
        Implements IOffset

        Private ReadOnly iAddress As Integer
        Private tValue As T
        Private bWritten As Boolean

        Public Sub New(address As Integer)
            iAddress = address
            FSUIPCConnection.listOffsets.Add(Me)
        End Sub

        Public Property Value As T
            Get
                Return tValue
            End Get
            Set(value As T)
                tValue = value
                bWritten = True
            End Set
        End Property

        Private ReadOnly Property Address As Integer Implements IOffset.Address
            Get
                Return iAddress
            End Get
        End Property

        Private Property Written As Boolean Implements IOffset.Written
            Get
                Return bWritten
            End Get
            Set(value As Boolean)
                bWritten = value
            End Set
        End Property

        ''' <summary>The value as the sim holds it, cut to the size of T as FSUIPC exchanges it.</summary>
        Private Property Raw As Long Implements IOffset.Raw
            Get
                Return Convert.ToInt64(tValue)
            End Get
            Set(value As Long)
                Dim n As Object = value
                Select Case GetType(T)
                    Case GetType(Byte) : n = CByte(value And &HFF)
                    Case GetType(Short) : n = CShort(If((value And &HFFFF) > Short.MaxValue, (value And &HFFFF) - 65536, value And &HFFFF))
                    Case GetType(Integer) : n = CInt(If((value And &HFFFFFFFFL) > Integer.MaxValue, (value And &HFFFFFFFFL) - 4294967296L, value And &HFFFFFFFFL))
                End Select
                tValue = CType(n, T)
            End Set
        End Property
    End Class

End Namespace
