' Stand-in for the maker's Vista.Web.Metadata library (not available here): only the types and members this site uses.
Imports System.Linq.Expressions

Namespace Web.Metadata

    ''' <summary>
    ''' How one input field of a form is shown and checked.
    ''' </summary>
    Public Class InputFieldMetadata
        Public Property IsDisplayed As Boolean
        Public Property IsRequired As Boolean
        Public Property IsEmail As Boolean
        Public Property IsPassword As Boolean
        Public Property LabelText As String
        Public Property MaxLength As Integer?
    End Class

    ''' <summary>
    ''' The input fields of a view model's form, by property name.
    ''' </summary>
    Public Class FieldMetadata(Of T)
        Private ReadOnly _fields As New Dictionary(Of String, InputFieldMetadata)

        Public Sub Add(Of TProperty)(field As Expression(Of Func(Of T, TProperty)), metadata As InputFieldMetadata)
            _fields(DirectCast(field.Body, MemberExpression).Member.Name) = metadata
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As InputFieldMetadata
            Get
                Return _fields(propertyName)
            End Get
        End Property

        ''' <summary>The fields in the order they were added, by property name.</summary>
        Public ReadOnly Property Fields As IEnumerable(Of KeyValuePair(Of String, InputFieldMetadata))
            Get
                Return _fields
            End Get
        End Property
    End Class

End Namespace
