' Replacement of the ceTe.DynamicPDF library (not available here): only the types and members this site
' uses. Drawing the document comes with the print-at-home issue.

Public Enum PageSize
    Letter
    A4
End Enum

Public Enum PageOrientation
    Portrait
    Landscape
End Enum

Public Enum TextAlign
    Left
    Center
    Right
End Enum

Public Enum VAlign
    Top
    Center
    Bottom
End Enum

Public Class Color
End Class

Public Class Grayscale
    Inherits Color

    Public Sub New(level As Single)
        Me.Level = level
    End Sub

    Public ReadOnly Property Level As Single
    Public Shared ReadOnly Black As New Grayscale(0)
End Class

Public Class WebColor
    Inherits Color

    Public Sub New(value As String)
        Me.Value = value
    End Sub

    Public ReadOnly Property Value As String
End Class

Public Class Font
    Public Sub New(name As String)
        Me.Name = name
    End Sub

    Public ReadOnly Property Name As String
    Public Shared ReadOnly SinoTypeSongLight As New Font("STSong-Light")
    Public Shared ReadOnly MonotypeHeiMedium As New Font("MHei-Medium")
    Public Shared ReadOnly HeiseiKakuGothicW5 As New Font("HeiseiKakuGo-W5")
    Public Shared ReadOnly HanyangSystemsGothicMedium As New Font("HYGoThic-Medium")
End Class

Public Class Document
    Public Property Creator As String
    Public Property Author As String
    Public Property Title As String
    Public ReadOnly Property Pages As New List(Of Page)

    Public Sub Draw(filePath As String)
        Throw New NotImplementedException("Print-at-home tickets: visPrintAtHome.aspx, PrintAtHomePdfGenerator and the ceTe.DynamicPDF replacement")
    End Sub
End Class

Public Class Page
    Public Sub New(size As PageSize, orientation As PageOrientation, margins As Single)
        Me.Size = size
        Me.Orientation = orientation
        Me.Margins = margins
    End Sub

    Public ReadOnly Property Size As PageSize
    Public ReadOnly Property Orientation As PageOrientation
    Public ReadOnly Property Margins As Single
    Public ReadOnly Property Elements As New List(Of PageElements.PageElement)
End Class

Namespace Text
    Public Class OpenTypeFont
        Inherits Font

        Public Sub New(fontFilePath As String)
            MyBase.New(fontFilePath)
        End Sub
    End Class
End Namespace

Namespace PageElements

    Public MustInherit Class PageElement
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
        Public Property Angle As Single
    End Class

    Public Class Image
        Inherits PageElement

        Public Sub New(path As String, x As Single, y As Single, scale As Single)
            MyBase.New(x, y)
            Me.Path = path
            Me.Scale = scale
        End Sub

        Public ReadOnly Property Path As String
        Public ReadOnly Property Scale As Single
    End Class

    Public Class TextArea
        Inherits PageElement

        Public Sub New(text As String, x As Single, y As Single, width As Single, height As Single, font As Font, fontSize As Single, color As Color)
            MyBase.New(x, y)
            Me.Text = text
            Me.Width = width
            Me.Height = height
            Me.Font = font
            Me.FontSize = fontSize
            Me.Color = color
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
        Public ReadOnly Property Font As Font
        Public ReadOnly Property FontSize As Single
        Public ReadOnly Property Color As Color
        Public Property Align As TextAlign
        Public Property VAlign As VAlign
    End Class

    Public Class Rectangle
        Inherits PageElement

        Public Sub New(x As Single, y As Single, width As Single, height As Single, borderColor As Color)
            MyBase.New(x, y)
            Me.Width = width
            Me.Height = height
            Me.BorderColor = borderColor
        End Sub

        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
        Public ReadOnly Property BorderColor As Color
    End Class

    Namespace BarCoding
        Public Class Code39
            Inherits PageElement

            Public Sub New(value As String, x As Single, y As Single, height As Single, xDimension As Single)
                MyBase.New(x, y)
                Me.Value = value
                Me.Height = height
                Me.XDimension = xDimension
            End Sub

            Public ReadOnly Property Value As String
            Public ReadOnly Property Height As Single
            Public ReadOnly Property XDimension As Single
        End Class
    End Namespace

End Namespace
