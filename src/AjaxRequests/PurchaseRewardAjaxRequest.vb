' Request data with a recognition ID and a cinema ID that may be null.
Namespace AjaxRequests

    Public Class PurchaseRewardAjaxRequest
        Public Property RecognitionId As Integer
        Public Property LoyaltyCinemaId As Integer?
    End Class

End Namespace
