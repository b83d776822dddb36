''' <summary>
''' The event source interface of AEQ, named by its ComSourceInterfaces attribute. COM clients
''' receive DataAvailable, StartProcessing and EndProcessing through it.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface AeqEvents
    Sub DataAvailable()
    Sub StartProcessing()
    Sub EndProcessing()
End Interface
