' Order figures returned beside an order update response; amounts are whole cents, and the
' delivery fee is held as a Long, unlike the other amounts.
Imports System.Runtime.Serialization

Public Class UpdatedOrderValues

    <DataMember()>
    Public Property lastUpdatedTime() As String

    <DataMember()>
    Public Property orderTotalInCents() As Integer

    <DataMember()>
    Public Property bookingFeeInCents() As Integer

    <DataMember()>
    Public Property deliveryFeeInCents() As Long

    <DataMember()>
    Public Property requiresPostage() As Boolean

End Class
