Imports System.Runtime.CompilerServices

''' <summary>
''' A dictionary that answers DefaultValue for a key it does not hold.
''' </summary>
Public Class DefaultDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IDictionary(Of TKey, TValue)

    Private ReadOnly _defaultValue As TValue

    Public Sub New(defaultValue As TValue)
        _defaultValue = defaultValue
    End Sub

    Default Public Overloads Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
        Get
            Dim value As TValue
            Return If(TryGetValue(key, value), value, _defaultValue)
        End Get
        Set(value As TValue)
            MyBase.Item(key) = value
        End Set
    End Property
End Class

Public Module DictionaryExtensions
    ''' <summary>
    ''' The key's value, or the type's default when the dictionary does not hold the key.
    ''' </summary>
    <Extension>
    Public Function GetValueOrDefault(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey) As TValue
        Dim value As TValue
        Return If(dictionary.TryGetValue(key, value), value, Nothing)
    End Function
End Module
