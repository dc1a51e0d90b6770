' Generic data contract that pairs a response of any type with the order's updated values.
Imports System.Runtime.Serialization

Namespace AjaxResponses

    <DataContract()> _
    Public Class OrderUpdateAjaxResponse(Of T)
        <DataMember()> Public Property response As T
        <DataMember()> Public Property updatedOrderValues As UpdatedOrderValues

    End Class

End Namespace
