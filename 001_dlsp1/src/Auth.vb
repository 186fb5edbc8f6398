' Declares a public Auth class that has no members.
Imports System.Data.SqlClient
Imports gartara.Enum1
Imports gartara.serviceDataContracts

Public Class Auth

End Class
