Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports gartara

''' <summary>
''' A channel made by ChannelFactory(Of contract).CreateChannel is typed as its contract, which
''' has no Close; the channel object itself is a communication object, and Close ends it.
''' </summary>
Module ChannelClose
    <Extension()> Public Sub Close(channel As IAccounts)
        CType(channel, ICommunicationObject).Close()
    End Sub
    <Extension()> Public Sub Close(channel As IAccountsJ)
        CType(channel, ICommunicationObject).Close()
    End Sub
    <Extension()> Public Sub Close(channel As ICompany)
        CType(channel, ICommunicationObject).Close()
    End Sub
    <Extension()> Public Sub Close(channel As IOperations)
        CType(channel, ICommunicationObject).Close()
    End Sub
    <Extension()> Public Sub Close(channel As ISales)
        CType(channel, ICommunicationObject).Close()
    End Sub
End Module
