Imports System.Runtime.Serialization

''' <summary>
''' The car assigned to a user; Id is -1 when none is.
''' </summary>
<DataContract>
Public Class UserCars
    <DataMember> Public Property Id As Integer
End Class

''' <summary>
''' The users' cars.
''' </summary>
Public Class UserCars_List
    Inherits List(Of UserCars)
End Class
