' Replacement of the ceTe.DynamicPDF library (not available here): only the types and members this site
' uses. PDFsharp draws the document. Positions are in points from the top left corner inside the page's
' margins; an element's Angle turns it clockwise about that corner. A font is a TrueType file: a name
' without a folder is looked for in the machine's font folders, and the built-in CJK fonts are drawn
' with DejaVu Sans, which lacks their glyphs.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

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

Public MustInherit Class Color
    Friend MustOverride Function ToXColor() As XColor
End Class

Public Class Grayscale
    Inherits Color

    Public Sub New(level As Single)
        Me.Level = level
    End Sub

    Public ReadOnly Property Level As Single
    Public Shared ReadOnly Black As New Grayscale(0)

    Friend Overrides Function ToXColor() As XColor
        Return XColor.FromGrayScale(Level)
    End Function
End Class

''' <summary>A colour written as on the web: "#RRGGBB" or a colour name such as "red".</summary>
Public Class WebColor
    Inherits Color

    Public Sub New(value As String)
        Me.Value = value
    End Sub

    Public ReadOnly Property Value As String

    Friend Overrides Function ToXColor() As XColor
        Dim rgb As Integer
        Dim hex = Value.TrimStart("#"c)
        If hex.Length = 6 AndAlso Integer.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, rgb) Then
            Return XColor.FromArgb(rgb >> 16 And 255, rgb >> 8 And 255, rgb And 255)
        End If
        Dim named = GetType(XColors).GetProperty(Value, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
        If named Is Nothing Then Throw New ArgumentException("Unknown colour " & Value)
        Return CType(named.GetValue(Nothing), XColor)
    End Function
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

    ''' <summary>The TrueType file the font is drawn with.</summary>
    Friend Overridable ReadOnly Property FilePath As String
        Get
            ' Every font that is not an OpenTypeFont is drawn from this one file, whatever its
            ' Name, where DynamicPDF draws each of its built-in fonts with that font's own glyphs.
            Return Locate("DejaVuSans.ttf")
        End Get
    End Property

    Private Shared ReadOnly _located As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' The file as named (a Windows path too), else the first of its name in the machine's font
    ''' folders; each name is looked up once.
    ''' </summary>
    Friend Shared Function Locate(fileName As String) As String
        Return _located.GetOrAdd(fileName, AddressOf Find)
    End Function

    Private Shared Function Find(fileName As String) As String
        Dim named = fileName.Replace("\"c, Path.DirectorySeparatorChar)
        If File.Exists(named) Then Return Path.GetFullPath(named)
        For Each folder In {"/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
            Dim found = If(Directory.Exists(folder), Directory.EnumerateFiles(folder, Path.GetFileName(named), SearchOption.AllDirectories).FirstOrDefault(), Nothing)
            If found IsNot Nothing Then Return found
        Next
        Throw New FileNotFoundException("No font file " & fileName)
    End Function
End Class

Namespace Text
    Public Class OpenTypeFont
        Inherits Font

        Public Sub New(fontFilePath As String)
            MyBase.New(fontFilePath)
        End Sub

        Friend Overrides ReadOnly Property FilePath As String
            Get
                Return Locate(Name)
            End Get
        End Property
    End Class
End Namespace

''' <summary>Hands PDFsharp the font files, each named by its path.</summary>
Friend Class FontFiles
    Implements IFontResolver

    Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo(familyName)
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Return File.ReadAllBytes(faceName)
    End Function
End Class

Public Class Document
    Public Property Creator As String
    Public Property Author As String
    Public Property Title As String
    Public ReadOnly Property Pages As New List(Of Page)

    Shared Sub New()
        GlobalFontSettings.FontResolver = New FontFiles()
    End Sub

    ''' <summary>Writes the document to the file as a PDF.</summary>
    Public Sub Draw(filePath As String)
        Using file = IO.File.Create(filePath.Replace("\"c, Path.DirectorySeparatorChar))
            Draw(file)
        End Using
    End Sub

    ''' <summary>Sends the document as the reply to the current request, shown in the browser.</summary>
    Public Sub DrawToWeb()
        Dim response = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "application/pdf"
        response.AddHeader("Content-Disposition", "inline; filename=document.pdf")
        Using buffer As New MemoryStream()
            Draw(buffer)
            response.BinaryWrite(buffer.ToArray())
        End Using
    End Sub

    Private Sub Draw(stream As Stream)
        Using pdf As New PdfSharp.Pdf.PdfDocument()
            pdf.Info.Creator = If(Creator, "")
            pdf.Info.Author = If(Author, "")
            pdf.Info.Title = If(Title, "")
            For Each page In Pages
                page.Draw(pdf.AddPage())
            Next
            pdf.Save(stream, False)
        End Using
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

    Friend Sub Draw(target As PdfSharp.Pdf.PdfPage)
        Dim shortSide = If(Size = PageSize.A4, 595.0, 612.0)
        Dim longSide = If(Size = PageSize.A4, 842.0, 792.0)
        target.Width = XUnit.FromPoint(If(Orientation = PageOrientation.Landscape, longSide, shortSide))
        target.Height = XUnit.FromPoint(If(Orientation = PageOrientation.Landscape, shortSide, longSide))
        Using graphics = XGraphics.FromPdfPage(target)
            For Each element In Elements
                Dim state = graphics.Save()
                graphics.RotateAtTransform(element.Angle, New XPoint(Margins + element.X, Margins + element.Y))
                element.Draw(graphics, Margins + element.X, Margins + element.Y)
                graphics.Restore(state)
            Next
        End Using
    End Sub
End Class

Namespace PageElements

    Public MustInherit Class PageElement
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
        Public Property Angle As Single

        ''' <summary>Draws the element with its top left corner at (left, top) on the page.</summary>
        Friend MustOverride Sub Draw(graphics As XGraphics, left As Double, top As Double)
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

        Friend Overrides Sub Draw(graphics As XGraphics, left As Double, top As Double)
            Using picture = XImage.FromFile(Path.Replace("\"c, IO.Path.DirectorySeparatorChar))
                graphics.DrawImage(picture, left, top, picture.PointWidth * Scale, picture.PointHeight * Scale)
            End Using
        End Sub
    End Class

    ''' <summary>Text in a box: lines break at line feeds and between words to fit the width; lines that do not fit the height are left out.</summary>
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

        Friend Overrides Sub Draw(graphics As XGraphics, left As Double, top As Double)
            Dim face As New XFont(Font.FilePath, FontSize)
            Dim lineHeight = face.GetHeight()
            Dim lines As New List(Of String)
            For Each paragraph In If(Text, "").Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim line = ""
                For Each word In paragraph.Split(" "c)
                    Dim longer = If(line = "", word, line & " " & word)
                    If line <> "" AndAlso graphics.MeasureString(longer, face).Width > Width Then
                        lines.Add(line)
                        line = word
                    Else
                        line = longer
                    End If
                Next
                lines.Add(line)
            Next
            Dim fitting = Math.Max(1, Math.Min(lines.Count, CInt(Math.Floor(Height / lineHeight))))
            Dim spare = Height - fitting * lineHeight
            Dim y = top + If(VAlign = VAlign.Top, 0, If(VAlign = VAlign.Center, spare / 2, spare))
            Dim brush As New XSolidBrush(Color.ToXColor())
            For Each line In lines.Take(fitting)
                Dim spareWidth = Width - graphics.MeasureString(line, face).Width
                graphics.DrawString(line, face, brush, left + If(Align = TextAlign.Left, 0, If(Align = TextAlign.Center, spareWidth / 2, spareWidth)), y, XStringFormats.TopLeft)
                y += lineHeight
            Next
        End Sub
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

        Friend Overrides Sub Draw(graphics As XGraphics, left As Double, top As Double)
            graphics.DrawRectangle(New XPen(BorderColor.ToXColor(), 1), left, top, Width, Height)
        End Sub
    End Class

    Namespace BarCoding
        ''' <summary>A Code 39 bar code, its narrow bars xDimension points wide and its wide ones three times that, with its value written below.</summary>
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

            Friend Overrides Sub Draw(graphics As XGraphics, left As Double, top As Double)
                ' Each character, and the start and stop characters, is 6 narrow and 3 wide elements and a narrow gap.
                Dim width = ((Value.Length + 2) * 16 - 1) * XDimension
                Dim code As New PdfSharp.Drawing.BarCodes.Code3of9Standard(Value, New XSize(width, Height)) With {.WideNarrowRatio = 3}
                PdfSharp.Extensions.DrawBarCode(graphics, code, XBrushes.Black, New XPoint(left, top))
                Dim face As New XFont(Font.Locate("DejaVuSans.ttf"), Math.Max(6, Height / 4))
                graphics.DrawString(Value, face, XBrushes.Black, New XRect(left, top + Height, width, face.GetHeight()), XStringFormats.TopCenter)
            End Sub
        End Class
    End Namespace

End Namespace
