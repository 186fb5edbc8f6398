' Holds shared process-wide state and a channel factory for ICompany service calls.
Imports gartara
Module globals1
    Public m_UserS As String = String.Empty
    Public ChannelFactoryC As New System.ServiceModel.ChannelFactory(Of ICompany)(Client.Binding, Client.EndpointAddress)
    Public AddressLinesInString As Integer

End Module
