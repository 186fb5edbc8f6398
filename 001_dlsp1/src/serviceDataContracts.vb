' Wraps ADO.NET tables and sets, a date range and image bytes in structures marked as data
' contracts, so they can be passed through DataContract serialization.
Imports System.Data

Public Class serviceDataContracts
    ''' <summary>
    ''' KnownType lets the serializer accept DataSet and DataTable values in the wrapped member.
    ''' </summary>
    <System.Runtime.Serialization.KnownType(GetType(DataSet))>
    <System.Runtime.Serialization.DataContract()>
    <System.Runtime.Serialization.KnownType(GetType(DataTable))>
    Public Structure dt
        <System.Runtime.Serialization.DataMember()>
        Dim a As DataTable
    End Structure

    <System.Runtime.Serialization.DataContract()>
    Public Structure ds
        <System.Runtime.Serialization.DataMember()>
        Dim b As DataSet
    End Structure

    <System.Runtime.Serialization.DataContract()>
    Public Structure glData
        <System.Runtime.Serialization.DataMember()>
        Dim fromDate As Date
        <System.Runtime.Serialization.DataMember()>
        Dim tillDate As Date
    End Structure

    ''' <summary>
    ''' filesize is sent as its own member next to the image bytes.
    ''' </summary>
    <System.Runtime.Serialization.DataContract()>
    Public Structure imageData
        <System.Runtime.Serialization.DataMember()>
        Dim filesize As Long
        <System.Runtime.Serialization.DataMember()>
        Dim image() As Byte
    End Structure
End Class
