' Extends Vehicle with a Quantity read from the Quantity column after the base Compile fills the
' vehicle columns; errors from either step end up in the one returned response.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports SSTools

<DataContract>
Public Class ReportVehicle
    Inherits Vehicle

    <DataMember>
    Public Property Quantity As Integer

    Public Overrides Function Compile(dr As SqlDataReader) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Try
            response = MyBase.Compile(dr)

            Me.Quantity = dr("Quantity")
        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

End Class
