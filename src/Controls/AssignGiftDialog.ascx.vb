' Declares the input rules for a gift-assignment form with recipient name, email, sender name and
' an optional message, each mapped to a localised label and a maximum length. The constructor
' registers one metadata entry per FormFields property in Fields, keyed by a lambda that selects
' that property.
Option Explicit On
Option Strict On

Imports Vista.Web.Metadata
Imports InternetTicketing.Infrastructure
Namespace Controls
Public Class AssignGiftDialog
    Inherits System.Web.UI.UserControl

#Region "Constructor"

    Public Sub New()
        Fields.Add(Function(f) f.Name, New InputFieldMetadata With {.IsDisplayed = True, .IsRequired = True, .LabelText = Localisation.AssignGift.LabelRecipient, .MaxLength = 100})
        Fields.Add(Function(f) f.Email, New InputFieldMetadata With {.IsDisplayed = True, .IsRequired = True, .IsEmail = True, .LabelText = Localisation.AssignGift.LabelEmail, .MaxLength = 254})
        Fields.Add(Function(f) f.SenderName, New InputFieldMetadata With {.IsDisplayed = True, .IsRequired = True, .LabelText = Localisation.AssignGift.LabelSender, .MaxLength = 255})
        Fields.Add(Function(f) f.GiftMessage, New InputFieldMetadata With {.IsDisplayed = True, .IsRequired = False, .LabelText = Localisation.AssignGift.LabelGiftMessage, .MaxLength = 100})
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Created by the auto-property initializer, which runs before the constructor body, so the Add
    ''' calls there find an instance already in place.
    ''' </summary>
    Protected Property Fields As New FieldMetadata(Of FormFields)

#End Region

#Region "Form fields"

    Protected Class FormFields
        Public Property Name As String
        Public Property Email As String
        Public Property SenderName As String
        Public Property GiftMessage As String
    End Class

#End Region

End Class
End Namespace
