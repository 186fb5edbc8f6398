' Shares one channel factory for IOperations, built from Client's binding and endpoint.
Imports gartara
Module globals2
    Public ChannelFactoryOp As New System.ServiceModel.ChannelFactory(Of IOperations)(Client.Binding, Client.EndpointAddress)
End Module
