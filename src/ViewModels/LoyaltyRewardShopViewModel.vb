' Holds the data for a loyalty reward shop page: the balance and update time as raw and formatted
' values, the cinemas, and a three-level tree. Recognition type categories hold item class
' categories, and those hold manual recognition items. The constructors create empty lists for the
' tree and the cinemas so views can loop over them without null checks. The nested classes carry
' both display strings and the underlying loyalty objects they were built from.
Imports System.Text.RegularExpressions
Imports Vista.Connect.Loyalty
Imports Vista.Loyalty.Interpreter
Imports Vista.Loyalty.Interpreter.DataTypes

Namespace ViewModels
    Public Class LoyaltyRewardShopViewModel
        Public Property TimeOfUpdateFormatted As String
        Public Property CurrentBalance As Decimal
        Public Property CurrentBalanceFormatted As String
        Public Property DefaultBalanceType As BalanceType
        Public Property Cinemas As IEnumerable(Of CinemaViewModel)
        Public Property RecognitionTypeCategories As IEnumerable(Of RecognitionTypeCategoryViewModel)
        Public Property AllManualRecognitions As IList(Of ManualRecognitionItemViewModel)
        Public Property AllRecognitionTypes As IList(Of RecognitionType)
        Public Property AllItemClasses As IList(Of ItemClass)
        Public Property AllItemGroups As IList(Of ItemGroup)

        ''' <summary>
        ''' Only these three collections are created; AllRecognitionTypes, AllItemClasses and
        ''' AllItemGroups stay Nothing until the caller assigns them.
        ''' </summary>
        Public Sub New()
            RecognitionTypeCategories = New List(Of RecognitionTypeCategoryViewModel)
            Cinemas = New List(Of CinemaViewModel)
            AllManualRecognitions = New List(Of ManualRecognitionItemViewModel)
        End Sub

        Public Class RecognitionTypeCategoryViewModel
            ''' <summary>
            ''' Name is stored separately, while HtmlSafeId is derived from RecognitionType.Name.
            ''' </summary>
            Public Property Name() As String
            Public Property RecognitionType As RecognitionType
            Public Property ItemClassCategories As IList(Of ItemClassCategoryViewModel)
            Public Property IsFirstCategory As Boolean

            Public Sub New()
                ' The item class list starts empty, so a category with no item classes renders
                ' nothing instead of failing.
                ItemClassCategories = New List(Of ItemClassCategoryViewModel)
            End Sub

            ''' <summary>
            ''' HtmlSafeId throws if RecognitionType is Nothing, and it builds a new Regex on every
            ''' read.
            ''' </summary>
            Public ReadOnly Property HtmlSafeId As String
                Get
                    Dim regex As New Regex("[^a-zA-Z0-9]")
                    ' Every character other than ASCII letters and digits is removed before
                    ' lowercasing, so "Gold Tier!" becomes "goldtier".
                    Return regex.Replace(RecognitionType.Name, String.Empty).ToLower()
                End Get
            End Property
        End Class

        Public Class ItemClassCategoryViewModel
            Public Property Name() As String
            Public Property ItemClass As ItemClass
            Public Property Items As IList(Of ManualRecognitionItemViewModel)
            Public Property IsFirstCategory As Boolean

            Public Sub New()
                ' The item list starts empty for the same reason as ItemClassCategories above.
                Items = New List(Of ManualRecognitionItemViewModel)
            End Sub
        End Class

        Public Class ManualRecognitionItemViewModel
            Public Property Name As String
            Public Property QuantityRemainingFormatted As String
            Public Property ExpiryDateFormatted As String
            Public Property Description As String
            Public Property CollectionNotes As String
            Public Property CollectionPeriodNotes As String
            ''' <summary>
            ''' The formatted strings are for display, while ManualRecognition keeps the source
            ''' Recognition.
            ''' </summary>
            Public Property ManualRecognition As Recognition
        End Class

        Public Class CinemaViewModel
            Public Property Name As String
            Public Property LoyaltyCinema As LoyaltyCinema
        End Class
    End Class
End Namespace
