' Shares one channel factory for IAccountsJ, built from Client's binding and endpoint.
Imports gartara
Module globals5
    Public ChannelFactoryAJ As New System.ServiceModel.ChannelFactory(Of IAccountsJ)(Client.Binding, Client.EndpointAddress)
End Module
