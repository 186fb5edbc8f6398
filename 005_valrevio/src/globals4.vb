' Shares one channel factory for IAccounts, built from Client's binding and endpoint.
Imports gartara
Module globals4
    Public ChannelFactoryA As New System.ServiceModel.ChannelFactory(Of IAccounts)(Client.Binding, Client.EndpointAddress)
End Module
