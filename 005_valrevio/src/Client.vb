Imports System.ServiceModel

''' <summary>
''' The client side of the service that Application.startService hosts: the binding and address
''' from which globals1..5 build their channel factories. On the server the service is reached
''' through the named pipe; any other machine reaches the server over HTTP at the address and port
''' entered in the server set-up (My.Settings.ipAddress, My.Settings.Port). The quotas are those
''' the host uses.
''' </summary>
Public Class Client

    Public Shared ReadOnly Property Binding As Channels.Binding
        Get
            If My.Settings.isServer Then
                Dim pipeBinding As New NetNamedPipeBinding()
                pipeBinding.MaxBufferPoolSize = Int32.MaxValue
                pipeBinding.MaxBufferSize = Int32.MaxValue
                pipeBinding.MaxReceivedMessageSize = Int32.MaxValue
                setQuotas(pipeBinding.ReaderQuotas)
                pipeBinding.TransactionFlow = False
                Return pipeBinding
            End If
            Dim httpBinding As New BasicHttpBinding()
            httpBinding.MaxBufferPoolSize = Int32.MaxValue
            httpBinding.MaxBufferSize = Int32.MaxValue
            httpBinding.MaxReceivedMessageSize = Int32.MaxValue
            setQuotas(httpBinding.ReaderQuotas)
            httpBinding.Security.Mode = BasicHttpSecurityMode.None
            Return httpBinding
        End Get
    End Property

    Public Shared ReadOnly Property EndpointAddress As EndpointAddress
        Get
            If My.Settings.isServer Then
                Return New EndpointAddress("net.pipe://localhost/")
            End If
            Return New EndpointAddress("http://" & My.Settings.ipAddress & ":" & My.Settings.Port.ToString)
        End Get
    End Property

    Private Shared Sub setQuotas(quotas As System.Xml.XmlDictionaryReaderQuotas)
        quotas.MaxDepth = Int32.MaxValue
        quotas.MaxStringContentLength = Int32.MaxValue
        quotas.MaxArrayLength = Int32.MaxValue
        quotas.MaxBytesPerRead = Int32.MaxValue
        quotas.MaxNameTableCharCount = Int32.MaxValue
    End Sub
End Class
