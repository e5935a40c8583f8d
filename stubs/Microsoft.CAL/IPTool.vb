' Stand-in for Microsoft.CAL (IP calculator): an IPv4 address with a network prefix, and what
' follows from them: the class, the network and broadcast addresses, the host range, the number
' of hosts and of subnets, and the mask of a prefix.

Namespace Microsoft.CAL

    Public Class CalIP

        Public Enum IPClass
            ClassA
            ClassB
            ClassC
            ClassD
            ClassE
        End Enum

    End Class

    Public Class IPTool

        Private ReadOnly m_Address As UInteger
        Private ReadOnly m_Ip As String
        Private m_Prefix As Integer

        ''' <summary>
        ''' An address that is not four dotted numbers of 0 to 255 leaves getIp Nothing.
        ''' The prefix starts at the class prefix, or 32 for an address without a class.
        ''' </summary>
        Public Sub New(ByVal ip As String)
            Dim parts = If(ip, String.Empty).Split("."c)
            Dim octet As Byte
            If parts.Length <> 4 OrElse Not parts.All(Function(p) Byte.TryParse(p, octet)) Then Return
            m_Address = parts.Aggregate(0UI, Function(sum, p) sum * 256UI + CUInt(Byte.Parse(p)))
            m_Ip = String.Join(".", parts.Select(Function(p) Byte.Parse(p).ToString))
            m_Prefix = If(getNetworkClassPrefix() = -1, 32, getNetworkClassPrefix())
        End Sub

        Public Function getIp() As String
            Return m_Ip
        End Function

        Public Function getNetworkClass() As CalIP.IPClass
            Dim first = m_Address >> 24
            If first < 128 Then Return CalIP.IPClass.ClassA
            If first < 192 Then Return CalIP.IPClass.ClassB
            If first < 224 Then Return CalIP.IPClass.ClassC
            If first < 240 Then Return CalIP.IPClass.ClassD
            Return CalIP.IPClass.ClassE
        End Function

        ''' <summary>
        ''' 8, 16 or 24 for the classes A, B and C; -1 for the classes D and E.
        ''' </summary>
        Public Function getNetworkClassPrefix() As Integer
            Select Case getNetworkClass()
                Case CalIP.IPClass.ClassA : Return 8
                Case CalIP.IPClass.ClassB : Return 16
                Case CalIP.IPClass.ClassC : Return 24
                Case Else : Return -1
            End Select
        End Function

        Public Function getNetworkPrefix() As Integer
            Return m_Prefix
        End Function

        Public Sub setNetworkPrefix(ByVal prefix As Integer)
            If prefix < 0 OrElse prefix > 32 Then Throw New ArgumentOutOfRangeException(NameOf(prefix))
            m_Prefix = prefix
        End Sub

        Private Shared Function Mask(ByVal prefix As Integer) As UInteger
            Return If(prefix = 0, 0UI, UInteger.MaxValue << (32 - prefix))
        End Function

        Private Shared Function ToText(ByVal address As UInteger) As String
            Return String.Join(".", New UInteger() {address >> 24, (address >> 16) And 255UI, (address >> 8) And 255UI, address And 255UI})
        End Function

        Public Function getNetworkMaskByPrefix(ByVal prefix As Integer) As String
            Return ToText(Mask(prefix))
        End Function

        Public Function getNetwork() As String
            Return ToText(m_Address And Mask(m_Prefix))
        End Function

        Public Function getBroadCast() As String
            Return ToText((m_Address And Mask(m_Prefix)) Or Not Mask(m_Prefix))
        End Function

        ''' <summary>
        ''' The first and the last host address: the ones after the network and before the
        ''' broadcast address.
        ''' </summary>
        Public Function getNetworkIPRange() As String()
            Dim network = m_Address And Mask(m_Prefix)
            Dim broadcast = network Or Not Mask(m_Prefix)
            If broadcast - network < 2 Then Return {ToText(network), ToText(broadcast)}
            Return {ToText(network + 1UI), ToText(broadcast - 1UI)}
        End Function

        Public Function getMaxNetworkHosts() As Long
            Return Math.Max(0L, (1L << (32 - m_Prefix)) - 2L)
        End Function

        ''' <summary>
        ''' The subnets that the prefix cuts the class network into; 1 for an address without a
        ''' class.
        ''' </summary>
        Public Function getMaxSubNets() As Long
            If getNetworkClassPrefix() = -1 Then Return 1
            Return 1L << Math.Max(0, m_Prefix - getNetworkClassPrefix())
        End Function

    End Class

End Namespace
