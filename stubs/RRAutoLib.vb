' Stand-in for RRAutoLib, the program maker's own library, which is not to be had: only the members that RRAuto calls.
' The CTC service holds the layout as its text; the Loconet service answers from a small simulated bus while
' CtcService.SimulationMode is on, and leaves every reply Nothing otherwise, as no LocoBuffer is attached here.
Imports System.IO
Imports RRAutoLib.CTC
Imports RRAutoLib.Loconet

Namespace RRAutoLib
    Public NotInheritable Class SpeechRecService
        Public Shared Sub Start()
        End Sub

        Public Shared Sub [Stop]()
        End Sub
    End Class
End Namespace

Namespace RRAutoLib.Remoting
    Public Class RemConnection
        Public Property RemInstance As Object
    End Class

    Public NotInheritable Class RemService
        Public Shared ReadOnly Property Connections As New List(Of RemConnection)
    End Class
End Namespace

Namespace RRAutoLib.CTC
    Public Enum SwitchState
        Thrown
        Closed
    End Enum

    Public Enum SerializationContent
        Layout
    End Enum

    Public Class Engine
        Public Function UnbindSlot(blnUpdateSlot As Boolean) As Task
            Return Task.CompletedTask
        End Function
    End Class

    Public NotInheritable Class CtcService
        Public Shared ReadOnly Property LoconetService As New LoconetService
        Public Shared ReadOnly Property Engines As New List(Of Engine)
        Public Shared Property SimulationMode As Boolean
        Public Shared Property ForceSetState As Boolean
        Public Shared Property LayoutText As String = ""

        Public Shared Sub Start()
        End Sub

        Public Shared Sub [Stop]()
        End Sub

        Public Shared Sub LoadLayout(strFileName As String)
            LayoutText = If(strFileName Is Nothing, "", File.ReadAllText(strFileName))
        End Sub

        Public Shared Sub SaveLayout(strFileName As String, enuContent As SerializationContent)
            File.WriteAllText(strFileName, LayoutText)
        End Sub

        Public Shared Async Function DisposeLayout() As Task
            For Each eng In Engines
                Await eng.UnbindSlot(False)
            Next
            Engines.Clear()
        End Function
    End Class
End Namespace

Namespace RRAutoLib.Loconet
    Public Class Packet
        Public Property RxPacket As Packet
    End Class

    Public Class PkLongAck
        Inherits Packet
    End Class

    Public Class PkBusy
        Inherits Packet
    End Class

    Public Class PkPeerXfer
        Inherits Packet
        Public Property Data As Byte()
    End Class

    Public Class PkComStatOps
        Inherits Packet
        Public Property CommandStationOps As SwitchState()
    End Class

    Public Class PkReqSlotData
        Inherits Packet
        Public ReadOnly Property Slot As Byte

        Public Sub New(bytSlot As Byte)
            Slot = bytSlot
        End Sub
    End Class

    Public Class PkRdWrSlotData
        Inherits Packet
        Public Property IsIntellibox As Boolean
        Public Property Data As Byte()
    End Class

    Public Class PkLocoIO
        Inherits Packet

        Public Enum ConfigType
            NotUsed
            BlockDetector
            PushButton
            Output
        End Enum

        Public Class PortConfig
            Public Property Port As Byte
            Public Property Config As ConfigType

            Friend Function Clone() As PortConfig
                Return DirectCast(MemberwiseClone(), PortConfig)
            End Function
        End Class

        Public Class Setup
            Public Property Version As Integer = 1
            Public Property AlternatePushButtons As Boolean
            Public Property ServoMotorOutputs As Boolean
            Public Property BlinkingRate As Byte
        End Class

        Friend Kind As String
        Friend Adr, SubAdr As Byte
        Friend Value As Object

        Public Function Read() As Object
            Return Value
        End Function

        Private Shared Async Function Request(objService As LoconetService, strKind As String, bytAdr As Byte, bytSubAdr As Byte, Optional objValue As Object = Nothing) As Task(Of PkLocoIO)
            Dim pk As New PkLocoIO With {.Kind = strKind, .Adr = bytAdr, .SubAdr = bytSubAdr, .Value = objValue}
            Await objService.TxPacket(pk)
            Return TryCast(pk.RxPacket, PkLocoIO)
        End Function

        Public Shared Function RequestConfig(objService As LoconetService, bytAdr As Byte, bytSubAdr As Byte, bytPort As Byte) As Task(Of PkLocoIO)
            Return Request(objService, "config", bytAdr, bytSubAdr, bytPort)
        End Function

        Public Shared Sub WriteConfig(objService As LoconetService, bytAdr As Byte, bytSubAdr As Byte, objPortConfig As PortConfig)
            Request(objService, "write", bytAdr, bytSubAdr, objPortConfig)
        End Sub

        Public Shared Function RequestSetup(objService As LoconetService, bytAdr As Byte, bytSubAdr As Byte) As Task(Of PkLocoIO)
            Return Request(objService, "setup", bytAdr, bytSubAdr)
        End Function

        Public Shared Function RequestStates(objService As LoconetService, bytAdr As Byte) As Task(Of PkLocoIO)
            Return Request(objService, "states", bytAdr, 0)
        End Function
    End Class

    Friend Class LocoIOBoard
        Friend ReadOnly Configs As PkLocoIO.PortConfig() = Enumerable.Range(1, 16).Select(Function(i) New PkLocoIO.PortConfig With {.Port = CByte(i)}).ToArray()
        Friend ReadOnly Setup As New PkLocoIO.Setup
        Friend ReadOnly States(15) As Boolean
    End Class

    Public Class LoconetService
        ' The simulated command station's option switches (index = switch number) and its slots.
        Private ReadOnly _objOps(64) As SwitchState
        Private ReadOnly _bytSlots As Byte()() = Enumerable.Range(0, 128).Select(Function(i) New Byte(9) {}).ToArray()
        ' The simulated LocoBuffer: firmware version nibbles and its error counters, high byte first.
        Private ReadOnly _bytVersion As Byte() = {&H10, &H0}
        Private ReadOnly _bytBadFrames(2), _bytCollisions(2) As Byte
        ' LocoIO boards by address * 256 + sub-address, each made when first addressed.
        Private ReadOnly _objBoards As New Dictionary(Of Integer, LocoIOBoard)

        Public Function TxPacket(pk As Packet) As Task
            If CtcService.SimulationMode Then pk.RxPacket = Reply(pk)
            Return Task.CompletedTask
        End Function

        Private Function Reply(pk As Packet) As Packet
            Select Case True
                Case TypeOf pk Is PkReqSlotData
                    Dim bytSlot = DirectCast(pk, PkReqSlotData).Slot
                    If bytSlot = 127 Then Return New PkComStatOps With {.CommandStationOps = CType(_objOps.Clone(), SwitchState())}
                    Return New PkRdWrSlotData With {.Data = CType(_bytSlots(bytSlot).Clone(), Byte())}
                Case TypeOf pk Is PkBusy
                    Return New PkPeerXfer With {.Data = New Byte() {0, _bytVersion(0)}.Concat(_bytBadFrames).Append(_bytVersion(1)).Concat(_bytCollisions).ToArray()}
                Case TypeOf pk Is PkLocoIO
                    Dim pkIO = DirectCast(pk, PkLocoIO)
                    Dim objBoard As LocoIOBoard = Nothing
                    ' States are asked of an address alone: the first board there answers.
                    If pkIO.Kind = "states" Then objBoard = _objBoards.FirstOrDefault(Function(kv) kv.Key >> 8 = pkIO.Adr).Value
                    If objBoard Is Nothing AndAlso Not _objBoards.TryGetValue(pkIO.Adr * 256 + pkIO.SubAdr, objBoard) Then
                        objBoard = New LocoIOBoard
                        _objBoards(pkIO.Adr * 256 + pkIO.SubAdr) = objBoard
                    End If
                    Dim objValue As Object = Nothing
                    Select Case pkIO.Kind
                        Case "config" : objValue = objBoard.Configs(CByte(pkIO.Value) - 1).Clone()
                        Case "write"
                            Dim objPortConfig = DirectCast(pkIO.Value, PkLocoIO.PortConfig)
                            objBoard.Configs(objPortConfig.Port - 1) = objPortConfig.Clone()
                            Return New PkLongAck
                        Case "setup" : objValue = objBoard.Setup
                        Case "states" : objValue = objBoard.States.Clone()
                    End Select
                    Return New PkLocoIO With {.Kind = pkIO.Kind, .Adr = pkIO.Adr, .SubAdr = pkIO.SubAdr, .Value = objValue}
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
