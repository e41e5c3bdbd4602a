''' <summary>
''' Contracts for TCP or UDP data channels. A receiver connects on a port, raises dataReceived with
''' a buffer and its length, and keeps a list of access entries. A sender connects to an address and
''' port, sends byte arrays, and holds an initial message as bytes or text along with an enabled
''' flag.
''' </summary>
Public Interface dChannelReceive
  Event dataReceived(ByVal data() As Byte, ByVal length As Integer)
  Sub connect()
  Sub disconnect()

  Property isConnected As Object

  Property port As Integer

  ReadOnly Property type As dataType

  Property accessList As List(Of accessList)
  Sub addACL(acl As accessList)
  Sub removeAcl(acl As accessList)
  Property loggingEnabled As Boolean
End Interface

Public Interface dChannelSend
  Sub connect()
  Sub disconnect()
  Sub send(ByVal data() As Byte)

  ReadOnly Property isConnected As Boolean
  ReadOnly Property type As dataType
  Property address As String
  Property port As Integer
  Property id As String
  Property name As String
  Property ctlid As Integer
  Property initMsg As Byte()
  Property initMsgString As String
  Property enabled As Boolean

  Property loggingEnabled As Boolean
End Interface

Public Enum dataType
  tcp
  udp
End Enum
