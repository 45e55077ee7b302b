Imports System.Runtime.Serialization

<DataContract> Public Class BuildingSiteList_SearchParameters

    <DataMember> Public Property BuildingSiteIds As List(Of Integer)
    <DataMember> Public Property Description As String
    ''' <summary>
    ''' A single status, kept separate from the StatusIds list.
    ''' </summary>
    <DataMember> Public Property StatusId As Integer
    <DataMember> Public Property StatusIds As List(Of Integer)
    <DataMember> Public Property Operators As List(Of Integer)
    <DataMember> Public Property JobCode As String
    <DataMember> Public Property ContractCode As String
    <DataMember> Public Property REL As String
    ''' <summary>
    ''' Nullable, so either end of the date range can be left empty as Nothing.
    ''' </summary>
    <DataMember> Public Property StartDate As Date?
    <DataMember> Public Property EndDate As Date?
    <DataMember> Public Property OperatorSearch As Boolean = False 'Vuol dire se deve rispettare i parametri di ricerca per operatore e lavorazione. Viene letto un oggetto settings letto da db e se il parametro è a true viene applicato
    <DataMember> Public Property OperatorRecent As Integer
    <DataMember> Public Property UserRoles As List(Of Integer)
    <DataMember> Public Property WorkCenterId As Integer

    ''' <summary>
    ''' These flags, like OperatorSearch, start as False unless the caller sets them.
    ''' </summary>
    <DataMember> Public Property SearchWithSameFilter As Boolean = False
    <DataMember> Public Property SearchWithSameFilterText As String
    <DataMember> Public Property LoadOperators As Boolean = False
End Class
