' Shares one channel factory for ISales, built from Client's binding and endpoint.
Imports gartara
Module globals3
    Public ChannelFactoryS As New System.ServiceModel.ChannelFactory(Of ISales)(Client.Binding, Client.EndpointAddress)
End Module
