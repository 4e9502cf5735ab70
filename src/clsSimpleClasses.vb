' Tracks per-client port subscriptions, gives ports a common base that raises data and state
' events, and models a five-pin GPIO port whose input and output pin strings can be set or pulsed.
' The GPI and GPO setters merge an incoming pin string into the current state, store it in
' lowercase, call SendGPIOChange and set boolNeedWrite. The GPI setter also sends a multicast
' change when a channel and multicast address are set. PulsePin sets one pin and arms a per-pin
' timer whose handler later sets the opposite level through those same setters. The serializable
' classes hold port and settings records, and clsStorePort's defaults match clsGPIOPort's.
Imports System.Threading
Imports System.ComponentModel

''' <summary>
''' Holds one client's socket id, login flag and the GPI and GPO ports it has subscribed to.
''' </summary>
Class clsClientState

    ''' <summary>
    ''' Entries are either port numbers stored as Long or the string "All", which IsSubscribed
    ''' treats as matching every port.
    ''' </summary>
    Private GPISubscribeList As New ArrayList
    Private GPOSubscribeList As New ArrayList
    Private lngSocketID As Long

    Friend Property SocketID() As Long
        Get
            SocketID = lngSocketID
        End Get
        Set(ByVal Value As Long)
            lngSocketID = Value
        End Set
    End Property

    Private boolHasLoggedIn As Boolean
    Friend Property HasLoggedIn() As Boolean
        Get
            HasLoggedIn = boolHasLoggedIn
        End Get
        Set(ByVal Value As Boolean)
            boolHasLoggedIn = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a port to the GPO list or the GPI list, and skips it if it is already there, so each
    ''' port appears once per list.
    ''' </summary>
    Friend Sub AddSubscribePort(ByVal lngPort As Long, ByVal boolIsGPO As Boolean)
        ' adds the port to list of ports this client is to receive from the node.  
        Try
            If boolIsGPO Then
                If GPOSubscribeList.Contains(lngPort) = False Then
                    GPOSubscribeList.Add(lngPort)
                End If
            Else
                If GPISubscribeList.Contains(lngPort) = False Then
                    GPISubscribeList.Add(lngPort)
                End If
            End If
        Catch exp As Exception
            DataMod.AssertDebug("clsClientState_AddSubscriptionPort Error - " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the "All" entry to the chosen list, so that client matches any port of that kind.
    ''' </summary>
    Friend Sub AddSubscribePort(ByVal boolIsGPO As Boolean)
        ' adds the port to list of ports this client is to receive from the node.  
        Try
            If boolIsGPO Then
                If GPOSubscribeList.Contains("All") = False Then GPOSubscribeList.Add("All")
            Else
                If GPISubscribeList.Contains("All") = False Then GPISubscribeList.Add("All")
            End If
        Catch exp As Exception
            DataMod.AssertDebug("clsClientState_AddSubscriptionPort Error - " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the chosen list holds the port or "All". For example, a GPI list of {"All"}
    ''' gives True for port 7. It returns False on an error.
    ''' </summary>
    Friend Function IsSubscribed(ByVal lngPort As Long, ByVal boolIsGPO As Boolean) As Boolean
        ' if the subscribe list contains the port we are looking for, return true.
        IsSubscribed = False
        Try
            If boolIsGPO Then
                If GPOSubscribeList.Contains(lngPort) = True Or GPOSubscribeList.Contains("All") = True Then
                    IsSubscribed = True
                End If
            Else
                If GPISubscribeList.Contains(lngPort) = True Or GPISubscribeList.Contains("All") = True Then
                    IsSubscribed = True
                End If
            End If
        Catch exp As Exception
            DataMod.AssertDebug("clsClientState_IsSubscribed Error - " & exp.Message)
        End Try

    End Function

End Class
''' <summary>
''' Base port that forwards data and state events. Its open state, SendData and PortInfoChanged do
''' nothing here, so a subclass supplies them by overriding.
''' </summary>
Class clsGenericPort
    Implements DataMod.IPort

    Private prvtPortInfo As New clsPortInfo

    Friend Event DataReceived As DataMod.IPort.DataReceivedEventHandler Implements DataMod.IPort.DataReceived
    Friend Event PortStateChanged As DataMod.IPort.PortStateChangedEventHandler Implements DataMod.IPort.PortStateChanged

    Friend Overridable Property PortOpen() As Boolean
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Friend Overridable Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1) Implements DataMod.IPort.SendData

    End Sub

    Friend Overridable ReadOnly Property PortState() As String

        Get
            PortState = "Generic Unknown State"
        End Get

    End Property

    Friend Property PortInfo() As clsPortInfo Implements DataMod.IPort.PortInfo

        Get
            PortInfo = Me.prvtPortInfo
        End Get

        Set(ByVal Value As clsPortInfo)
            ' Swaps in the new info first, then passes the old info to PortInfoChanged so an
            ' override can compare the two. Any failure is rethrown with the Err description.
            Try
                Dim OldInfo As clsPortInfo
                OldInfo = Me.prvtPortInfo
                Me.prvtPortInfo = Value
                PortInfoChanged(OldInfo)
            Catch
                Throw New Exception("Generic Port Set PortIfno Error - " & Err.Description)
            End Try

        End Set

    End Property

    Friend Overridable Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)

    End Sub

    ''' <summary>
    ''' Lets code outside the declaring class fire DataReceived, because VB only allows RaiseEvent
    ''' inside the class that declares the event. lngSubID defaults to -1.
    ''' </summary>
    Friend Sub TripDataReceived(ByRef strData As String, ByVal lngPortID As Long, Optional ByVal lngSubID As Long = -1)

        RaiseEvent DataReceived(strData, lngPortID, lngSubID)

    End Sub

    Friend Sub TripPortStateChanged(ByRef strState As String, ByVal lngPortID As Long)

        RaiseEvent PortStateChanged(strState, lngPortID)

    End Sub

    ''' <summary>
    ''' Calls each subscriber one by one. It marshals the call through ISynchronizeInvoke when the
    ''' target needs it, and otherwise calls it directly.
    ''' </summary>
    Private Sub RaiseEventSafe(ByVal ev As [Delegate], ByRef args As Object())
        If ev Is Nothing Then Exit Sub

        For Each d As System.Delegate In ev.GetInvocationList
            Dim syncInvoke As Boolean = False
            Try
                ' A target that does not implement ISynchronizeInvoke makes this cast throw.
                ' syncInvoke is still False at that point, so the Catch calls the delegate
                ' directly.
                Dim synchronizer As ISynchronizeInvoke = CType(d.Target, ISynchronizeInvoke)

                If synchronizer IsNot Nothing Then
                    If synchronizer.InvokeRequired Then
                        syncInvoke = True
                        synchronizer.Invoke(d, args)
                        Continue For
                    End If
                End If

                ' syncInvoke is set before the call, so an exception thrown by the handler itself
                ' is not caught and retried a second time.
                syncInvoke = True
                d.DynamicInvoke(args)
            Catch ex As Exception
                If Not syncInvoke Then d.DynamicInvoke(args)
            End Try
        Next
    End Sub
End Class
''' <summary>
''' One numbered port with five GPI and five GPO pins, each written as "h" or "l". It also holds an
''' optional channel, multicast flags and pulse timers.
''' </summary>
Class clsGPIOPort

    ''' <summary>
    ''' The string must hold at least five characters. GetRevisedGPIO reads exactly positions 0 to 4
    ''' and falls back to "hhhhh" if it cannot.
    ''' </summary>
    Private prvtGPI As String = "hhhhh"
    Private prvtGPO As String = "hhhhh"
    Private lngNum As Long
    ''' <summary>
    ''' Guards writes to the pin strings. The pulse timers fire on thread-pool threads, so a setter
    ''' can run at the same time as other callers.
    ''' </summary>
    Private SendLock As New System.Threading.ReaderWriterLock

    Private strName As String

    Private prvtChannel As Long = -1
    ''' <summary>
    ''' Five timers and five states per direction, one for each pin, indexed 0 to 4. Each is created
    ''' on its first pulse.
    ''' </summary>
    Private PulseGPITimer(4) As Timers.Timer
    Private PulseGPOTimer(4) As Timers.Timer

    Private PulseGPIState(4) As String
    Private PulseGPOState(4) As String

    Private prvtSendMulticastLWCP As Boolean = False
    Private prvtSendMulticastGPIO As Boolean = True

    Private prvtPassThru As Boolean = False

    Friend Property LWChannel() As Long
        Get
            LWChannel = prvtChannel
        End Get
        Set(ByVal Value As Long)
            prvtChannel = Value
        End Set
    End Property

    Friend Property PortName() As String

        Get
            PortName = strName
        End Get

        Set(ByVal Value As String)

            ' boolNeedWrite is set only when the name actually changes.
            If strName <> Value Then
                strName = Value
                boolNeedWrite = True
            End If

        End Set

    End Property

    Friend Property PortNumber() As Long
        Get
            PortNumber = lngNum
        End Get
        Set(ByVal Value As Long)
            lngNum = Value
            ' VB treats an empty string as equal to Nothing, so an unset or empty name becomes a
            ' default. For example, port 3 becomes "Port3". This goes through the PortName setter
            ' and so also sets boolNeedWrite.
            If PortName = Nothing Then PortName = "Port" & lngNum.ToString
        End Set
    End Property

    ' if the Port is activated - we need to call the public property set to set the GPI or GPO
    ' so that the GPIO notification code will execute.

    Friend Property GPI() As String
        Get
            GPI = prvtGPI
        End Get
        Set(ByVal Value As String)

            ' The merged result marks changed pins in uppercase. The lowercase form is what gets
            ' stored and compared.
            Dim strVal As String = GetRevisedGPIO(Value, False)

            If LCase(strVal) <> prvtGPI Then

                ' Waits at most 50 ms. ReaderWriterLock throws if the lock is not obtained in that
                ' time, and this setter has no handler for that.
                SendLock.AcquireWriterLock(50)
                prvtGPI = LCase(strVal)
                SendLock.ReleaseWriterLock()

                ' now notify everyone else that the GPIO's changed.
                SendGPIOChange(lngNum, strVal, False)
                boolNeedWrite = True

                ' Send the multicast LWCP message if the channel is not -1 - if multicast ip exists
                If prvtChannel > -1 AndAlso LocalMultiIP <> "0.0.0.0" AndAlso LocalMultiIP <> String.Empty Then
                    SendMulticastGPIOChange(prvtChannel, strVal, prvtSendMulticastGPIO, prvtSendMulticastLWCP)
                End If

            End If
        End Set
    End Property

    Friend Property GPO() As String
        Get
            GPO = prvtGPO
        End Get
        Set(ByVal Value As String)

            ' Works like the GPI setter but on prvtGPO, and without the multicast step.
            Dim strVal As String = GetRevisedGPIO(Value, True)

            If LCase(strVal) <> prvtGPO Then

                SendLock.AcquireWriterLock(50)
                prvtGPO = LCase(strVal)
                SendLock.ReleaseWriterLock()

                ' now notify everyone else that the GPIO's changed.
                SendGPIOChange(lngNum, strVal, True)
                boolNeedWrite = True

            End If
        End Set
    End Property

    ''' <summary>
    ''' Merges a requested pin string into the current one. Each "h" or "l" sets that pin, and any
    ''' other character or missing position leaves the pin as it is. Example: current "hhlhh" and
    ''' value "xLhx" give "hLHhh". Pin 1 changes to L, pin 2 changes to H, and pins 0, 3 and 4 stay
    ''' the same. Only changed pins come back in uppercase.
    ''' </summary>
    Private Function GetRevisedGPIO(ByVal value As String, ByVal boolIsGPO As Boolean) As String



        Try

            Dim GPIOState(4) As String

            Dim newState As String
            Dim strGPIO As String

            newState = value.ToLower

            If boolIsGPO Then
                strGPIO = prvtGPO
            Else
                strGPIO = prvtGPI
            End If

            For i As Integer = 0 To 4
                GPIOState(i) = strGPIO.Substring(i, 1)
            Next

            ' Characters after the fifth are dropped, so longer inputs only affect pins 0 to 4.
            If newState.Length > 5 Then newState = newState.Substring(0, 5)

            Dim Index As Integer = 0

            For Index = 0 To 4

                If newState.Length - 1 >= Index Then

                    'Prevents the value from incorrectly being recorded as "l" or "h"
                    Dim strPin As String = newState.Substring(Index, 1)
                    Select Case strPin
                        Case "h"

                            If (GPIOState(Index) <> "h") Then
                                GPIOState(Index) = "H"
                            End If

                        Case "l"

                            If (GPIOState(Index) <> "l") Then
                                GPIOState(Index) = "L"
                            End If

                    End Select

                End If

            Next

            Return String.Join("", GPIOState)

        Catch Exp As Exception
            AssertDebug("clsGPIOPort_SetGPIO Error - " & Exp.Message)
            ' Any error, such as a stored string shorter than five characters, returns all pins
            ' high.
            Return "hhhhh"
        End Try

    End Function

    ''' <summary>
    ''' Sets one pin to strState and starts that pin's timer. When the timer fires after dblDuration
    ''' milliseconds, the handler sets the opposite level. Example: pin 2 with "l" sets "xxlxx" now
    ''' and "xxhxx" later.
    ''' </summary>
    Public Sub PulsePin(ByVal boolGPO As Boolean, ByVal intPin As Integer, ByVal strState As String, ByVal dblDuration As Double)

        Try

            ' Only a single-character state and a pin from 0 to 4 are accepted. Anything else does
            ' nothing.
            If Len(strState) = 1 And intPin > -1 And intPin < 5 Then
                Dim strPins As String = Nothing
                For p As Integer = 0 To 4

                    If p = intPin Then
                        strPins = strPins & strState
                    Else
                        strPins = strPins & "x"
                    End If
                Next

                If boolGPO = True Then
                    PulseGPOState(intPin) = strState
                    ' The timer and its handler are created once per pin. A new pulse on the same
                    ' pin reuses the timer and restarts it with the new duration.
                    If PulseGPOTimer(intPin) Is Nothing Then
                        PulseGPOTimer(intPin) = New System.Timers.Timer
                        AddHandler PulseGPOTimer(intPin).Elapsed, AddressOf OnGPOPulse
                    End If
                    ' An interval of zero or less makes Timers.Timer throw. The empty Catch below
                    ' swallows that, after the state has already been stored.
                    PulseGPOTimer(intPin).Interval = dblDuration
                    PulseGPOTimer(intPin).Enabled = True
                    GPO = strPins
                Else
                    PulseGPIState(intPin) = strState
                    If PulseGPITimer(intPin) Is Nothing Then
                        PulseGPITimer(intPin) = New System.Timers.Timer
                        AddHandler PulseGPITimer(intPin).Elapsed, AddressOf OnGPIPulse
                    End If
                    PulseGPITimer(intPin).Interval = dblDuration
                    PulseGPITimer(intPin).Enabled = True
                    GPI = strPins
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Finds which GPI pin's timer fired by matching its reference, stops it so it runs only once,
    ''' then sets the opposite of the stored pulse level.
    ''' </summary>
    Private Sub OnGPIPulse(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)

        Try

            For i As Integer = 0 To 4
                If Not PulseGPITimer(i) Is Nothing AndAlso PulseGPITimer(i) Is source Then
                    PulseGPITimer(i).Enabled = False

                    ' A stored state other than h or l, such as "x", changes nothing when the
                    ' timer fires.
                    Select Case PulseGPIState(i)

                        Case "L", "l"
                            Dim strPins As String = Nothing
                            For c As Integer = 0 To 4

                                If c = i Then
                                    strPins = strPins & "h"
                                Else
                                    strPins = strPins & "x"
                                End If
                            Next

                            GPI = strPins

                        Case "H", "h"
                            Dim strPins As String = Nothing
                            For c As Integer = 0 To 4

                                If c = i Then
                                    strPins = strPins & "l"
                                Else
                                    strPins = strPins & "x"
                                End If
                            Next

                            GPI = strPins
                    End Select

                    ' Clears the stored state so a stale value is not reused. Return stops the
                    ' search once the matching timer is found.
                    PulseGPIState(i) = Nothing
                    Return
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same as OnGPIPulse, but for the GPO timers, states and setter.
    ''' </summary>
    Private Sub OnGPOPulse(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        Try

            For i As Integer = 0 To 4
                If Not PulseGPOTimer(i) Is Nothing AndAlso PulseGPOTimer(i) Is source Then
                    PulseGPOTimer(i).Enabled = False

                    Select Case PulseGPOState(i)

                        Case "L", "l"
                            Dim strPins As String = Nothing
                            For c As Integer = 0 To 4

                                If c = i Then
                                    strPins = strPins & "h"
                                Else
                                    strPins = strPins & "x"
                                End If
                            Next

                            GPO = strPins

                        Case "H", "h"
                            Dim strPins As String = Nothing
                            For c As Integer = 0 To 4

                                If c = i Then
                                    strPins = strPins & "l"
                                Else
                                    strPins = strPins & "x"
                                End If
                            Next

                            GPO = strPins
                    End Select

                    PulseGPOState(i) = Nothing
                    Return
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This flag and SendMulticastGPIO are passed to SendMulticastGPIOChange whenever a GPI change
    ''' is multicast.
    ''' </summary>
    Friend Property SendMulticastLWCP() As Boolean
        Get
            SendMulticastLWCP = prvtSendMulticastLWCP
        End Get
        Set(ByVal Value As Boolean)
            prvtSendMulticastLWCP = Value
        End Set
    End Property

    Friend Property SendMulticastGPIO() As Boolean
        Get
            SendMulticastGPIO = prvtSendMulticastGPIO
        End Get
        Set(ByVal Value As Boolean)
            prvtSendMulticastGPIO = Value
        End Set
    End Property

    Friend Property PassThru() As Boolean
        Get
            PassThru = prvtPassThru
        End Get
        Set(ByVal Value As Boolean)
            prvtPassThru = Value
        End Set
    End Property

End Class
''' <summary>
''' Serializable settings for one port. PortType picks one of the listed kinds.
''' </summary>
<Serializable()> Public Class clsPortInfo
    Public PortID As Long
    Public PortType As enumPortType
    Public PortName As String
    Public PortDescription As String
    Public PortSettings As String
    Public PortEOM As String
    Public PortInitData As String

    Public Enum enumPortType
        enmSerial
        enmTCPServer
        enmUDPServer
        enmTCPClient
        enmUDPClient
        enmAxiaDriverGPO
    End Enum
End Class
''' <summary>
''' Serializable root of stored settings. It holds the multicast address, the stored ports in
''' arrPortInfo and the DuplicateCommands values.
''' </summary>
<Serializable()> Public Class clsStoreData

    Public LocalMulticastIP As String
    Public ReturnToLWChannelOnClear As Boolean = True

    Public arrPortInfo() As clsStorePort

    Public DuplicateCommandsToIPPort As String
    Public DuplicateCommandsToInitCmd As String
    Public DuplicateLaunchDelay As Long

End Class
''' <summary>
''' Serializable record of one GPIO port's number, pin states, name and flags.
''' </summary>
<Serializable()> Public Class clsStorePort


    Public Num As Long
    Public GPIState As String
    Public GPOState As String

    Public Name As String

    ''' <summary>
    ''' These defaults (-1, False, True, False) match the field defaults in clsGPIOPort.
    ''' </summary>
    Public LivewireChannel As Long = -1
    Public SendMulticastLWCP As Boolean = False
    Public SendMulticastGPIO As Boolean = True
    Public PassThru As Boolean = False


End Class
