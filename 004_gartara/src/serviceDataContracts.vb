' Groups the WCF data contracts passed to and from the service; each nested structure is marked
' DataContract, and its DataMember fields are what gets serialized. glData is the date range many
' IAccounts and IAccountsJ operations take, and glUpdateData carries the input of
' AdminAdditionalSettingsUpdate.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Public Class serviceDataContracts
    <DataContract>
    Public Structure imageData
        <DataMember>
        Public filesize As Long
        <DataMember>
        Public image() As Byte
        <DataMember>
        Public FileName As String
        <DataMember>
        Public message As String
    End Structure


    <DataContract>
    Public Structure glUpdateData
        <DataMember>
        Public updateName As String

        '[1] to identify the key
        <DataMember>
        Public key As String

        <DataMember>
        Public [int] As Integer

        <DataMember>
        Public int2 As Integer
    End Structure

    <DataContract>
    Public Structure glData
        <DataMember>
        Public fromDate As Date

        <DataMember>
        Public tillDate As Date
    End Structure

    ''used for datatables
    <DataContract>
    Public Structure dt
        ''' <summary>
        ''' Pairs the DataTable with the message string below so both travel in one serialized
        ''' value; ds does the same for a DataSet.
        ''' </summary>
        <DataMember>
        Public a As DataTable

        <DataMember>
        Public message As String
    End Structure

    ''used for datasets
    <DataContract>
    Public Structure ds
        <DataMember>
        Public b As DataSet

        <DataMember>
        Public message As String
    End Structure

    ''used for transaction tables: templates and stock debit/credit batches
    <DataContract>
    Public Structure TemplateData
        <DataMember>
        Public dt As DataTable
    End Structure

End Class
