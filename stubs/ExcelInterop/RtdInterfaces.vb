' Stand-in for the Excel interop assembly: the RTD interfaces with only the members that
' RTD_API calls or implements.

Public Interface IRTDUpdateEvent
    Property HeartbeatInterval As Integer
    Sub UpdateNotify()
    Sub Disconnect()
End Interface

Public Interface IRtdServer
    Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer
    Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Object(), ByRef GetNewValues As Boolean) As Object
    Function RefreshData(ByRef TopicCount As Integer) As Object(,)
    Sub DisconnectData(ByVal TopicID As Integer)
    Function Heartbeat() As Integer
    Sub ServerTerminate()
End Interface
